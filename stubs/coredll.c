/* Stand-in for the phone's coredll.dll, which Mono loads as libcoredll.so. It holds only what
 * SapScheduler and WaPaC call: the user notification calls, whose database is a plain text file,
 * $HOME/.phone_notifications, one line a notification:
 *     handle TAB start time (YYYY-MM-DD hh:mm:ss) TAB application TAB arguments
 * and SendMessage, which has no other windows to tell. Strings are UTF-16 on the phone. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef uint16_t WCHAR;
typedef struct { uint16_t Year, Month, DayOfWeek, Day, Hour, Minute, Second, Milliseconds; } SYSTEMTIME;

#pragma pack(push, 4)
typedef struct {
    uint32_t Size, Type, Event;
    const WCHAR *pAppName, *pArgs;
    SYSTEMTIME StartTime, EndTime;
} CE_NOTIFICATION_TRIGGER;
#pragma pack(pop)

#define MAX_NOTIFICATIONS 1000
#define LINE 8192
/* On the 32-bit phone the 16-byte CE_NOTIFICATION_INFO_HEADER and the 52-byte trigger come
 * before the strings. */
#define HEADER 16
#define TRIGGER 52
/* The only kind of notification that is booked here. */
#define CE_NOTIFICATION_TYPE_TIME 2

static char lines[MAX_NOTIFICATIONS][LINE];

static FILE *open_database(const char *mode)
{
    char path[4096];
    snprintf(path, sizeof path, "%s/.phone_notifications", getenv("HOME"));
    return fopen(path, mode);
}

static int load(void)
{
    int count = 0;
    FILE *f = open_database("r");
    while (f && count < MAX_NOTIFICATIONS && fgets(lines[count], LINE, f)) {
        lines[count][strcspn(lines[count], "\n")] = 0;
        count++;
    }
    if (f)
        fclose(f);
    return count;
}

static int find(int count, intptr_t handle)
{
    for (int i = 0; i < count; i++)
        if (handle && atol(lines[i]) == handle)
            return i;
    return -1;
}

static void to_utf8(const WCHAR *s, char *out)
{
    for (; s && *s; s++) {
        if (*s < 0x80) {
            *out++ = *s;
        } else if (*s < 0x800) {
            *out++ = 0xC0 | *s >> 6;
            *out++ = 0x80 | (*s & 0x3F);
        } else {
            *out++ = 0xE0 | *s >> 12;
            *out++ = 0x80 | (*s >> 6 & 0x3F);
            *out++ = 0x80 | (*s & 0x3F);
        }
    }
    *out = 0;
}

/* Writes s as UTF-16 with its NUL end at out and returns the byte after it. */
static unsigned char *to_utf16(const unsigned char *s, unsigned char *out)
{
    WCHAR c;
    do {
        if (*s < 0x80) {
            c = *s++;
        } else if (*s < 0xE0) {
            c = (s[0] & 0x1F) << 6 | (s[1] & 0x3F);
            s += 2;
        } else {
            c = (s[0] & 0x0F) << 12 | (s[1] & 0x3F) << 6 | (s[2] & 0x3F);
            s += 3;
        }
        memcpy(out, &c, 2);
        out += 2;
    } while (c);
    return out;
}

intptr_t CeSetUserNotificationEx(intptr_t hNotification, const CE_NOTIFICATION_TRIGGER *trigger, const void *userNotification)
{
    static char app[LINE / 2], args[LINE / 2];
    const SYSTEMTIME *t = &trigger->StartTime;
    intptr_t handle = 1;
    int count = load();
    for (int i = 0; i < count; i++)
        if (atol(lines[i]) >= handle)
            handle = atol(lines[i]) + 1;
    FILE *f = open_database("a");
    if (!f)
        return 0;
    to_utf8(trigger->pAppName, app);
    to_utf8(trigger->pArgs, args);
    fprintf(f, "%ld\t%04u-%02u-%02u %02u:%02u:%02u\t%s\t%s\n", (long)handle,
            t->Year, t->Month, t->Day, t->Hour, t->Minute, t->Second, app, args);
    fclose(f);
    return handle;
}

int CeGetUserNotificationHandles(intptr_t *handles, uint32_t count, uint32_t *needed)
{
    int stored = load();
    *needed = stored;
    for (int i = 0; i < stored && i < (int)count; i++)
        handles[i] = atol(lines[i]);
    return 1;
}

int CeGetUserNotification(intptr_t handle, uint32_t size, uint32_t *needed, unsigned char *buffer)
{
    static unsigned char strings[LINE * 2];
    SYSTEMTIME start = {0};
    uint32_t info[] = {(uint32_t)handle, 0, 0, 0, TRIGGER, CE_NOTIFICATION_TYPE_TIME, 0, 0, 0};
    int i = find(load(), handle);
    char *time = i < 0 ? NULL : strchr(lines[i], '\t');
    char *app = time ? strchr(time + 1, '\t') : NULL;
    char *args = app ? strchr(app + 1, '\t') : NULL;
    if (!args)
        return 0;
    *app++ = *args++ = 0;
    sscanf(time + 1, "%hu-%hu-%hu %hu:%hu:%hu", &start.Year, &start.Month, &start.Day,
           &start.Hour, &start.Minute, &start.Second);
    *needed = HEADER + TRIGGER + (to_utf16((unsigned char *)args, to_utf16((unsigned char *)app, strings)) - strings);
    if (!buffer || size < *needed)
        return 0;
    memset(buffer, 0, HEADER + TRIGGER);
    memcpy(buffer, info, sizeof info);
    memcpy(buffer + HEADER + 20, &start, sizeof start);
    memcpy(buffer + HEADER + TRIGGER, strings, *needed - HEADER - TRIGGER);
    return 1;
}

int CeClearUserNotification(intptr_t handle)
{
    int count = load(), gone = find(count, handle);
    FILE *f = gone < 0 ? NULL : open_database("w");
    if (!f)
        return 0;
    for (int i = 0; i < count; i++)
        if (i != gone)
            fprintf(f, "%s\n", lines[i]);
    fclose(f);
    return 1;
}

int32_t SendMessage(intptr_t hWnd, uint32_t msg, int32_t wParam, int32_t lParam)
{
    return 0;
}
