using System;
using System.IO;
using SapScheduler;
using Xunit;

public class SchedulerTests
{
	// The phone's notification database, as the stand-in in stubs/ keeps it: one line a booking,
	// handle TAB time TAB application TAB arguments.
	static string[] Bookings()
	{
		string database = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".phone_notifications");
		return File.Exists(database) ? File.ReadAllLines(database) : new string[0];
	}

	[Fact]
	public void BooksTheAppAtTheGivenTime()
	{
		new Scheduler(new DateTime(2027, 3, 4, 5, 6, 7), @"\Apps\Booked.exe", "-now");

		Assert.Contains(Bookings(), b => b.EndsWith("\t2027-03-04 05:06:07\t\\Apps\\Booked.exe\t-now"));
	}

	[Fact]
	public void ClearsEveryBookingOfTheAppAndNoneOfAnother()
	{
		DateTime inAnHour = DateTime.Now.AddHours(1);
		new Scheduler(inAnHour, @"\Apps\Cleared.exe", "");
		new Scheduler(inAnHour, @"\Apps\Cleared.exe.old", "");
		new Scheduler(inAnHour, @"\Apps\Cleared.exe", "-again");

		new Scheduler(@"\Apps\Cleared.exe");

		Assert.DoesNotContain(Bookings(), b => b.Contains("\\Apps\\Cleared.exe\t"));
		Assert.Contains(Bookings(), b => b.Contains("\\Apps\\Cleared.exe.old\t"));
	}
}
