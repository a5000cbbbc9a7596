/*
 * Schedules and cancels Windows CE user notifications through coredll.dll. The first constructor
 * builds a time trigger that names an application path and its arguments, records the trigger's
 * marshaled size, registers it and keeps the returned handle. The second constructor instead lists
 * every notification handle and reads each notification's raw bytes. It decodes a UTF-16 string
 * that starts at byte 68 and clears each notification whose trimmed string equals the given path.
 * Every native query that needs a buffer is called twice: once empty to learn the required size,
 * then again with a buffer of that size.
 */
using System;
using System.Runtime.InteropServices;

namespace SapScheduler
{
	public class Scheduler
	{
		/// <summary>
		/// Value stored in the trigger's Type field, so the notification fires at StartTime.
		/// </summary>
		private const int CE_NOTIFICATION_TYPE_TIME = 2;

		[DllImport("coredll.dll", SetLastError = true)]
		private static extern int CeSetUserNotificationEx(
			int hNotification,
			byte[] lpTrigger,
			byte[] lpUserNotification);

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		private class CE_NOTIFICATION_TRIGGER
		{
			public uint Size;
			public uint Type;
			public uint Event;
			[MarshalAs(UnmanagedType.LPWStr)]
			public String pAppName;
			[MarshalAs(UnmanagedType.LPWStr)]
			public String pArgs;
			public SYSTEMTIME StartTime;
			public SYSTEMTIME EndTime;
		}

		/// <summary>
		/// This overload marshals the trigger class by reference; the constructor passes null for
		/// the user-notification argument.
		/// </summary>
		[DllImport("coredll.dll", EntryPoint = "CeSetUserNotificationEx")]
		private static extern IntPtr CeSetUserNotificationEx(
			IntPtr notification,
			CE_NOTIFICATION_TRIGGER notificationTrigger,
			CE_USER_NOTIFICATION userNotification);

		private class CE_USER_NOTIFICATION
		{
			uint ActionFlags;
			[MarshalAs(UnmanagedType.LPWStr)]
			string pDialogTitle;
			[MarshalAs(UnmanagedType.LPWStr)]
			string DialogText;
			[MarshalAs(UnmanagedType.LPWStr)]
			string Sound;
			uint MaxSound;
			uint Reserved;
		}

		[DllImport("coredll.dll", SetLastError = true)]
		private static extern bool CeClearUserNotification(
			IntPtr hNotification);

		/**
		 * Retrieves the specified notification's trigger time and title.
		 */
		[DllImport("coredll.dll", SetLastError = true)]
		private static extern bool CeGetUserNotification(
			IntPtr hNotification,
			int cBufferSize,
			out int pcBytesNeeded,
			Byte[] Buffer);

		/**
		 * Retrieves an array of native notification handles.
		 */
		[DllImport("coredll.dll", SetLastError = true)]
		private static extern bool CeGetUserNotificationHandles(
			IntPtr[] rghNotifications,
			int cHandles,
			out int pcHandlesNeeded);

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		private struct SYSTEMTIME
		{
			[MarshalAs(UnmanagedType.U2)]
			private short Year;
			[MarshalAs(UnmanagedType.U2)]
			private short Month;
			[MarshalAs(UnmanagedType.U2)]
			private short DayOfWeek;
			[MarshalAs(UnmanagedType.U2)]
			private short Day;
			[MarshalAs(UnmanagedType.U2)]
			private short Hour;
			[MarshalAs(UnmanagedType.U2)]
			private short Minute;
			[MarshalAs(UnmanagedType.U2)]
			private short Second;
			[MarshalAs(UnmanagedType.U2)]
			private short Milliseconds;

			internal SYSTEMTIME(DateTime dt)
			{
				Year = (short)dt.Year;
				Month = (short)dt.Month;
				// The cast of the DayOfWeek enum gives 0 for Sunday through 6 for Saturday.
				DayOfWeek = (short)dt.DayOfWeek;
				Day = (short)dt.Day;
				Hour = (short)dt.Hour;
				Minute = (short)dt.Minute;
				Second = (short)dt.Second;
				Milliseconds = (short)dt.Millisecond;
			}
		}

		private IntPtr notificationHandle = IntPtr.Zero;

		public Scheduler(
			DateTime scheduledTime,
			string appPath,
			string appArgs)
		{
			CE_NOTIFICATION_TRIGGER notificationTrigger
				= new CE_NOTIFICATION_TRIGGER();
			notificationTrigger.Type = CE_NOTIFICATION_TYPE_TIME;
			notificationTrigger.pAppName = appPath;
			notificationTrigger.pArgs = appArgs;
			notificationTrigger.StartTime = new SYSTEMTIME(scheduledTime);
			// A default SYSTEMTIME leaves every end-time field at zero.
			notificationTrigger.EndTime = new SYSTEMTIME();
			// Marshal.SizeOf measures the marshaled layout of the class, not its string contents.
			notificationTrigger.Size = (uint)Marshal.SizeOf(notificationTrigger);
			notificationHandle = CeSetUserNotificationEx(
				IntPtr.Zero,
				notificationTrigger,
				null);
		}

		public Scheduler(
			string appPath)
		{
			ClearNotifications(appPath);
		}

		private void ClearNotifications
			(string appPath)
		{
			int handlesNeeded;
			// With a null array and a count of zero, this call only reports in handlesNeeded how
			// many handles exist.
			CeGetUserNotificationHandles(null, 0, out handlesNeeded);
			IntPtr[] notificationHandles = new IntPtr[handlesNeeded];
			CeGetUserNotificationHandles(notificationHandles,
				handlesNeeded, out handlesNeeded);

			int bufferSize;
			foreach (IntPtr handle in notificationHandles)
			{
				// The same probe pattern: a zero-length call reports the byte count this
				// notification needs.
				CeGetUserNotification(handle, 0, out bufferSize, null);
				Byte[] buf = new Byte[bufferSize];

				if (CeGetUserNotification(handle,
					bufferSize, out bufferSize, buf))
				{
					// For example, a terminator found at byte 80 gives a length of 80 minus 68,
					// which is 12 bytes, or six UTF-16 characters.
					int indexTermination = TerminationIndex(buf, 68);
					string appName
						= System.Text.Encoding.Unicode.
							GetString(buf, 68, indexTermination - 68);
					// The comparison is ordinal and case-sensitive, and only the stored name is
					// trimmed.
					if (appName.Trim().Equals(appPath))
					{
						CeClearUserNotification(handle);
					}
				}
			}

		}

		private int TerminationIndex(Byte[] buf, int start)
		{
			// Stepping two bytes at a time keeps each check aligned to whole UTF-16 characters
			// from the start offset.
			for (int i = start; i < buf.Length; i += 2)
			{
				if (buf[i] == 0 && buf[i + 1] == 0)
					return i;
			}
			// If no terminator is found, this returns the last index, so decoding covers the rest
			// of the buffer except its final byte.
			return buf.Length - 1;
		}

	}
}
