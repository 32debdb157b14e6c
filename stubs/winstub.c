/*
 * Stand-in for the Windows DLLs that CYNOREX calls (kernel32, hid, setupapi, user32) and for the
 * USB robotics adapter itself, for running the library under Mono on Linux. It is not Windows.
 *
 * The USB bus: the file named by STUB_USB_DEVICES lists the plugged HIDs, one a line, as
 * "VVVV PPPP SERIAL" in hex. Each is a HID class interface with the path
 * \\?\hid#vid_vvvv&pid_pppp#serial#{4d1e55b2-f16f-11cf-88cb-001111000030}.
 * Every device is a loopback: each 65-byte output report written becomes its next input report.
 * I/O on a device no longer listed fails. A thread polls the file and posts WM_DEVICECHANGE to the
 * windows registered with RegisterDeviceNotification, as an X ClientMessage that Mono's X11 driver
 * takes as a posted message.
 * Handles are ints, as the library holds them. Errors are left in errno, which Mono reads as the
 * last Win32 error.
 */
#include <X11/Xlib.h>
#include <ctype.h>
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/mman.h>
#include <unistd.h>

typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;
typedef struct { uintptr_t Internal, InternalHigh; uint32_t Offset, OffsetHigh; intptr_t hEvent; } OVERLAPPED;
typedef struct { int32_t cbSize; GUID guid; int32_t Flags; intptr_t Reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { int32_t Size; uint16_t VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;
typedef struct { uint16_t Usage, UsagePage, InputLength, OutputLength, FeatureLength, Rest[27]; } HIDP_CAPS;

static const GUID hid_guid = {0x4D1E55B2, 0xF16F, 0x11CF, {0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30}};

#define REPORT 65      /* report id and 64 bytes */
#define MAXDEV 32
#define MAXQ 64
#define PATHLEN 160
#define FIRST_HANDLE 0x100
#define MAXHANDLE 256

typedef struct { char path[PATHLEN]; uint16_t vid, pid; } device;
typedef struct { char path[PATHLEN]; uint8_t report[MAXQ][REPORT]; int head, count, cap; } queue;
typedef struct { int used, is_event, signaled, access; char path[PATHLEN]; OVERLAPPED *pending; } handle;
typedef struct { intptr_t hwnd; GUID guid; int used; } registration;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static handle handles[MAXHANDLE];
static queue queues[MAXDEV];
static registration registrations[8];
static pthread_t poller;
static int poller_started;

/* Sets the last error after the lock is released and gives the failure value. */
static int fail(int error, int value) { errno = error; return value; }

static int list_devices(device *out)
{
    int n = 0;
    char line[256], serial[64];
    unsigned vid, pid;
    const char *name = getenv("STUB_USB_DEVICES");
    FILE *f = name ? fopen(name, "r") : NULL;
    if (!f) return 0;
    while (n < MAXDEV && fgets(line, sizeof line, f))
        if (sscanf(line, "%x %x %63s", &vid, &pid, serial) == 3) {
            for (char *c = serial; *c; c++) *c = tolower((unsigned char)*c);
            snprintf(out[n].path, PATHLEN, "\\\\?\\hid#vid_%04x&pid_%04x#%s#{4d1e55b2-f16f-11cf-88cb-001111000030}",
                     vid, pid, serial);
            out[n].vid = vid;
            out[n].pid = pid;
            n++;
        }
    fclose(f);
    return n;
}

static int find_device(const char *path, device *found)
{
    device all[MAXDEV];
    int n = list_devices(all);
    for (int i = 0; i < n; i++)
        if (strcasecmp(all[i].path, path) == 0) { if (found) *found = all[i]; return 1; }
    return 0;
}

static queue *queue_for(const char *path)
{
    for (int i = 0; i < MAXDEV; i++)
        if (strcasecmp(queues[i].path, path) == 0) return &queues[i];
    for (int i = 0; i < MAXDEV; i++)
        if (!queues[i].path[0]) { snprintf(queues[i].path, PATHLEN, "%s", path); queues[i].cap = MAXQ; return &queues[i]; }
    return &queues[0];
}

/* The open file handle h whose device is still listed, else NULL; found, if given, gets the device. */
static handle *device_handle(int h, device *found)
{
    int i = h - FIRST_HANDLE;
    if (i < 0 || i >= MAXHANDLE || !handles[i].used || handles[i].is_event) return NULL;
    return find_device(handles[i].path, found) ? &handles[i] : NULL;
}

static handle *event_handle(intptr_t h)
{
    intptr_t i = h - FIRST_HANDLE;
    return (i >= 0 && i < MAXHANDLE && handles[i].used && handles[i].is_event) ? &handles[i] : NULL;
}

static int new_handle(void)
{
    for (int i = 0; i < MAXHANDLE; i++)
        if (!handles[i].used) { memset(&handles[i], 0, sizeof handles[i]); handles[i].used = 1; return i; }
    return -1;
}

static void finish(OVERLAPPED *ov, uintptr_t status, uintptr_t bytes)
{
    handle *e = event_handle(ov->hEvent);
    ov->Internal = status;
    ov->InternalHigh = bytes;
    if (e) e->signaled = 1;
}

/* ---- kernel32 ---- */

int CreateFileW(const uint16_t *name, int access, int share, void *security, int disposition, int flags, int template_file)
{
    char path[PATHLEN];
    int i = 0, h;
    for (; name && name[i] && i < PATHLEN - 1; i++) path[i] = (char)name[i];
    path[i] = 0;
    pthread_mutex_lock(&lock);
    h = (name && find_device(path, NULL)) ? new_handle() : -1;
    if (h >= 0) { snprintf(handles[h].path, PATHLEN, "%s", path); handles[h].access = access; }
    pthread_mutex_unlock(&lock);
    return h < 0 ? fail(2, -1) : h + FIRST_HANDLE;
}

int CreateEventW(void *attributes, int manual_reset, int initial_state, const uint16_t *name)
{
    pthread_mutex_lock(&lock);
    int h = new_handle();
    if (h >= 0) { handles[h].is_event = 1; handles[h].signaled = initial_state; }
    pthread_mutex_unlock(&lock);
    return h < 0 ? 0 : h + FIRST_HANDLE;
}

/* A pending read ends as STATUS_CANCELLED; closing the handle cancels it too. */
static int cancel(int h, int close)
{
    int i = h - FIRST_HANDLE;
    pthread_mutex_lock(&lock);
    int ok = i >= 0 && i < MAXHANDLE && handles[i].used;
    if (ok && handles[i].pending) { finish(handles[i].pending, 0xC0000120, 0); handles[i].pending = NULL; }
    if (ok && close) handles[i].used = 0;
    pthread_mutex_unlock(&lock);
    return ok ? 1 : fail(6, 0);   /* ERROR_INVALID_HANDLE */
}

int CancelIo(int h) { return cancel(h, 0); }

int CloseHandle(int h) { return cancel(h, 1); }

int WriteFile(int h, const uint8_t *buffer, int length, int *written, void *overlapped)
{
    pthread_mutex_lock(&lock);
    handle *d = device_handle(h, NULL);
    int ok = d && (d->access & 0x40000000) && length == REPORT;
    if (ok) {
        queue *q = queue_for(d->path);
        if (q->count == q->cap) { q->head = (q->head + 1) % MAXQ; q->count--; }   /* the oldest report is lost */
        memcpy(q->report[(q->head + q->count) % MAXQ], buffer, REPORT);
        q->count++;
        *written = REPORT;
    }
    pthread_mutex_unlock(&lock);
    return ok ? 1 : fail(d ? 87 : 1167, 0);
}

/* Only overlapped reads: one completes at once when a report is queued, else it stays pending. */
int ReadFile(int h, uint8_t *buffer, int length, int *read, OVERLAPPED *ov)
{
    pthread_mutex_lock(&lock);
    handle *d = device_handle(h, NULL);
    int error = !d ? 1167 : !(d->access & 0x80000000) || !ov || length < REPORT ? 87 : 0;
    if (!error) {
        queue *q = queue_for(d->path);
        if (q->count) {
            memcpy(buffer, q->report[q->head], REPORT);
            q->head = (q->head + 1) % MAXQ;
            q->count--;
            *read = REPORT;
            finish(ov, 0, REPORT);
        } else {
            ov->Internal = 0x103;   /* STATUS_PENDING */
            d->pending = ov;
            error = 997;            /* ERROR_IO_PENDING */
        }
    }
    pthread_mutex_unlock(&lock);
    return error ? fail(error, 0) : 1;
}

int WaitForSingleObject(int h, int milliseconds)
{
    for (int waited = 0;; waited++) {
        pthread_mutex_lock(&lock);
        handle *e = event_handle(h);
        int signaled = e && e->signaled;
        if (signaled) e->signaled = 0;   /* an auto-reset event */
        pthread_mutex_unlock(&lock);
        if (!e) return fail(6, -1);     /* WAIT_FAILED */
        if (signaled) return 0;         /* WAIT_OBJECT_0 */
        if (milliseconds != -1 && waited >= milliseconds) return 0x102;   /* WAIT_TIMEOUT */
        usleep(1000);
    }
}

/* ---- hid ---- */

void HidD_GetHidGuid(GUID *guid) { *guid = hid_guid; }

int HidD_GetAttributes(int h, HIDD_ATTRIBUTES *attributes)
{
    device dev;
    pthread_mutex_lock(&lock);
    int ok = device_handle(h, &dev) != NULL;
    pthread_mutex_unlock(&lock);
    if (!ok) return fail(1167, 0);
    attributes->VendorID = dev.vid;
    attributes->ProductID = dev.pid;
    attributes->VersionNumber = 0x0100;
    return 1;
}

/* The preparsed data holds only the report lengths. */
int HidD_GetPreparsedData(int h, void **data)
{
    pthread_mutex_lock(&lock);
    int ok = device_handle(h, NULL) != NULL;
    pthread_mutex_unlock(&lock);
    if (!ok) return fail(1167, 0);
    *data = calloc(1, sizeof(HIDP_CAPS));
    ((HIDP_CAPS *)*data)->UsagePage = 0xFF00;
    ((HIDP_CAPS *)*data)->Usage = 1;
    ((HIDP_CAPS *)*data)->InputLength = ((HIDP_CAPS *)*data)->OutputLength = REPORT;
    return 1;
}

int HidP_GetCaps(void *data, HIDP_CAPS *caps) { *caps = *(HIDP_CAPS *)data; return 0x110000; }

int HidD_FreePreparsedData(void *data) { free(data); return 1; }

int HidD_FlushQueue(int h)
{
    pthread_mutex_lock(&lock);
    handle *d = device_handle(h, NULL);
    if (d) queue_for(d->path)->count = 0;
    pthread_mutex_unlock(&lock);
    return d ? 1 : fail(1167, 0);
}

int HidD_SetNumInputBuffers(int h, int count)
{
    pthread_mutex_lock(&lock);
    handle *d = device_handle(h, NULL);
    int ok = d && count >= 2 && count <= MAXQ;
    if (ok) { queue *q = queue_for(d->path); q->cap = count; if (q->count > count) q->count = count; }
    pthread_mutex_unlock(&lock);
    return ok ? 1 : fail(d ? 87 : 1167, 0);
}

/* ---- setupapi: a device information set is a snapshot of the listed devices ---- */

typedef struct { int count; device dev[MAXDEV]; } device_set;

intptr_t SetupDiGetClassDevsW(const GUID *guid, const uint16_t *enumerator, int parent, int flags)
{
    device_set *set = calloc(1, sizeof *set);
    if (memcmp(guid, &hid_guid, sizeof hid_guid) == 0) set->count = list_devices(set->dev);
    return (intptr_t)set;
}

int SetupDiEnumDeviceInterfaces(device_set *set, void *info, const GUID *guid, int index, SP_DEVICE_INTERFACE_DATA *data)
{
    if (index < 0 || index >= set->count) return fail(259, 0);   /* ERROR_NO_MORE_ITEMS */
    data->guid = *guid;
    data->Flags = 1;
    data->Reserved = index;
    return 1;
}

int SetupDiGetDeviceInterfaceDetailW(device_set *set, SP_DEVICE_INTERFACE_DATA *data, uint8_t *detail, int size,
                                     int *required, void *info)
{
    const char *path = set->dev[data->Reserved].path;
    int length = (int)strlen(path), need = 4 + 2 * (length + 1);
    if (required) *required = need;
    if (!detail || size < need) return fail(122, 0);   /* ERROR_INSUFFICIENT_BUFFER */
    for (int i = 0; i <= length; i++) { detail[4 + 2 * i] = (uint8_t)path[i]; detail[5 + 2 * i] = 0; }
    return 1;
}

int SetupDiDestroyDeviceInfoList(device_set *set) { free(set); return 1; }

/* ---- user32 ---- */

#define NOTICE_SIZE (12 + 16 + 2 * 128)

static void post_notice(Display *display, Atom atom, long change, const char *path)
{
    /* An X ClientMessage carries 32-bit values, so lParam must point below 4 GiB. The notices are
       reused in turn; each is read before 64 more come. */
    static uint8_t *notices;
    static int next;
    if (!notices) notices = mmap(NULL, 64 * NOTICE_SIZE, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    uint8_t *notice = notices + NOTICE_SIZE * (next++ % 64);
    int length = (int)strlen(path);
    memset(notice, 0, NOTICE_SIZE);
    *(int32_t *)notice = 12 + 16 + 2 * (length + 1);
    *(int32_t *)(notice + 4) = 5;   /* DBT_DEVTYP_DEVICEINTERFACE */
    memcpy(notice + 12, &hid_guid, 16);
    for (int i = 0; i < length && i < 127; i++) notice[28 + 2 * i] = (uint8_t)toupper((unsigned char)path[i]);
    for (int r = 0; r < 8; r++) {
        pthread_mutex_lock(&lock);
        registration reg = registrations[r];
        pthread_mutex_unlock(&lock);
        if (!reg.used || memcmp(&reg.guid, &hid_guid, sizeof hid_guid) != 0) continue;
        XEvent event;
        memset(&event, 0, sizeof event);
        event.xclient.type = ClientMessage;
        event.xclient.window = (Window)reg.hwnd;
        event.xclient.message_type = atom;
        event.xclient.format = 32;
        event.xclient.data.l[0] = reg.hwnd;
        event.xclient.data.l[1] = 0x219;   /* WM_DEVICECHANGE */
        event.xclient.data.l[2] = change;
        event.xclient.data.l[3] = (long)notice;
        XSendEvent(display, (Window)reg.hwnd, False, NoEventMask, &event);
        XFlush(display);
    }
}

static int listed(const char *path, device *devices, int count)
{
    for (int i = 0; i < count; i++)
        if (strcmp(devices[i].path, path) == 0) return 1;
    return 0;
}

static device before[MAXDEV];   /* the devices listed at the last poll */
static int count_before;

static void *poll_devices(void *unused)
{
    static device now[MAXDEV];
    Display *display = XOpenDisplay(NULL);
    if (!display) return NULL;
    Atom atom = XInternAtom(display, "_SWF_PostMessageAtom", False);
    for (;;) {
        usleep(100000);
        int count_now = list_devices(now);
        for (int i = 0; i < count_now; i++)
            if (!listed(now[i].path, before, count_before)) post_notice(display, atom, 0x8000, now[i].path);
        for (int i = 0; i < count_before; i++)
            if (!listed(before[i].path, now, count_now)) post_notice(display, atom, 0x8004, before[i].path);
        memcpy(before, now, sizeof now);
        count_before = count_now;
    }
}

intptr_t RegisterDeviceNotification(intptr_t window, const uint8_t *filter, int flags)
{
    int r = 0;
    if (flags != 0 || *(const int32_t *)(filter + 4) != 5) return fail(87, 0);
    pthread_mutex_lock(&lock);
    while (r < 8 && registrations[r].used) r++;
    if (r < 8) {
        registrations[r].used = 1;
        registrations[r].hwnd = window;
        memcpy(&registrations[r].guid, filter + 12, sizeof(GUID));
        if (!poller_started) {
            count_before = list_devices(before);
            poller_started = pthread_create(&poller, NULL, poll_devices, NULL) == 0;
        }
    }
    pthread_mutex_unlock(&lock);
    return r < 8 ? r + 1 : fail(8, 0);
}

int UnregisterDeviceNotification(intptr_t notification)
{
    if (notification < 1 || notification > 8) return fail(87, 0);
    pthread_mutex_lock(&lock);
    registrations[notification - 1].used = 0;
    pthread_mutex_unlock(&lock);
    return 1;
}
