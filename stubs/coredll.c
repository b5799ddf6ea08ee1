/* Stand-in for coredll.dll, the Windows CE kernel calls that NotificationListener and CPowerState
 * make: message queues, power and device notification requests, events and a wait over queues
 * and events. Handles are small numbers (1 to MAX_HANDLES), so CPowerState's Integer handles hold
 * them. Names are ignored: each CreateMsgQueue and CreateEvent makes a new object. There is no
 * operating system behind it; two exports of its own play its part:
 *   PostPowerBroadcast(message, flags)       a POWER_BROADCAST to each power-notification queue
 *                                            whose requested flags include the message
 *   PostDeviceNotification(name, attached)   a DEVDETAIL (UTF-16 name) to each device-notification
 *                                            queue
 * Each returns how many queues it reached. */
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define MAX_HANDLES 256
#define INFINITE 0xFFFFFFFFu
#define WAIT_TIMEOUT 0x102u
#define WAIT_FAILED 0xFFFFFFFFu
#define EVENT_RESET 2
#define EVENT_SET 3
#define LMEM_ZEROINIT 0x40

enum kind { FREE, QUEUE, EVENT, POWER_REQUEST, DEVICE_REQUEST };

struct message {
    struct message *next;
    uint32_t size;
    unsigned char data[];
};

struct object {
    enum kind kind;
    uint32_t max_messages, max_size, count; /* QUEUE */
    struct message *first, *last;
    int manual, signalled;                  /* EVENT */
    uint32_t queue, flags;                  /* POWER_REQUEST, DEVICE_REQUEST */
};

typedef struct {
    uint32_t dwSize, dwFlags, dwMaxMessages, cbMaxMessage, bReadAccess;
} MSGQUEUEOPTIONS;

static struct object objects[MAX_HANDLES + 1];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t changed = PTHREAD_COND_INITIALIZER;

/* Handles come as pointers from NotificationListener and as 32-bit Integers from CPowerState, so
 * only the low 32 bits count. */
static struct object *get(uintptr_t h, enum kind kind)
{
    uint32_t i = (uint32_t)h;
    if (i < 1 || i > MAX_HANDLES || objects[i].kind != kind)
        return NULL;
    return &objects[i];
}

static uintptr_t add(struct object o)
{
    uintptr_t h = 0;
    pthread_mutex_lock(&lock);
    for (uint32_t i = 1; i <= MAX_HANDLES && !h; i++)
        if (objects[i].kind == FREE) {
            objects[i] = o;
            h = i;
        }
    pthread_mutex_unlock(&lock);
    if (!h)
        errno = ENOMEM;
    return h;
}

/* Frees a queue's messages and the object; called with the lock held. */
static int release(struct object *o)
{
    if (!o)
        return 0;
    while (o->first) {
        struct message *m = o->first;
        o->first = m->next;
        free(m);
    }
    memset(o, 0, sizeof *o);
    return 1;
}

static int release_of(uintptr_t h, enum kind kind, enum kind other)
{
    pthread_mutex_lock(&lock);
    struct object *o = get(h, kind);
    int ok = release(o ? o : get(h, other));
    pthread_mutex_unlock(&lock);
    if (!ok)
        errno = EINVAL;
    return ok;
}

/* Appends a message unless it is too long or the queue is full; called with the lock held. */
static int post(struct object *q, const void *data, uint32_t size)
{
    if (!q || size > q->max_size || (q->max_messages && q->count >= q->max_messages))
        return 0;
    struct message *m = malloc(sizeof *m + size);
    if (!m)
        return 0;
    m->next = NULL;
    m->size = size;
    memcpy(m->data, data, size);
    if (q->last)
        q->last->next = m;
    else
        q->first = m;
    q->last = m;
    q->count++;
    return 1;
}

static struct timespec *deadline_in(uint32_t ms, struct timespec *ts)
{
    if (ms == INFINITE)
        return NULL;
    clock_gettime(CLOCK_REALTIME, ts);
    ts->tv_sec += ms / 1000;
    ts->tv_nsec += (long)(ms % 1000) * 1000000L;
    if (ts->tv_nsec >= 1000000000L) {
        ts->tv_sec++;
        ts->tv_nsec -= 1000000000L;
    }
    return ts;
}

/* Waits for the next change; 0 once the deadline has passed. Called with the lock held. */
static int wait_for_change(const struct timespec *deadline)
{
    if (!deadline)
        return pthread_cond_wait(&changed, &lock) == 0;
    return pthread_cond_timedwait(&changed, &lock, deadline) != ETIMEDOUT;
}

uintptr_t CreateMsgQueue(const char *name, const MSGQUEUEOPTIONS *options)
{
    (void)name;
    if (!options || !options->cbMaxMessage) {
        errno = EINVAL;
        return 0;
    }
    struct object o = { .kind = QUEUE, .max_messages = options->dwMaxMessages,
                        .max_size = options->cbMaxMessage };
    return add(o);
}

int ReadMsgQueue(uintptr_t h, void *buffer, uint32_t size, uint32_t *read, uint32_t timeout,
                 uint32_t *flags)
{
    struct timespec ts, *deadline = deadline_in(timeout, &ts);
    int ok = 0;
    pthread_mutex_lock(&lock);
    struct object *q = get(h, QUEUE);
    while (q && !q->first && timeout && wait_for_change(deadline))
        q = get(h, QUEUE);
    if (q && q->first && q->first->size <= size) {
        struct message *m = q->first;
        q->first = m->next;
        if (!q->first)
            q->last = NULL;
        q->count--;
        memcpy(buffer, m->data, m->size);
        *read = m->size;
        *flags = 0;
        free(m);
        ok = 1;
    }
    int error = q ? (q->first ? ENOBUFS : ETIMEDOUT) : EINVAL;
    pthread_mutex_unlock(&lock);
    if (!ok)
        errno = error;
    return ok;
}

int CloseMsgQueue(uintptr_t h)
{
    return release_of(h, QUEUE, QUEUE);
}

/* A notification request of that kind on a queue that exists. */
static uintptr_t request(enum kind kind, uintptr_t queue, uint32_t flags)
{
    pthread_mutex_lock(&lock);
    int known = get(queue, QUEUE) != NULL;
    pthread_mutex_unlock(&lock);
    if (!known) {
        errno = EINVAL;
        return 0;
    }
    struct object o = { .kind = kind, .queue = (uint32_t)queue, .flags = flags };
    return add(o);
}

uintptr_t RequestPowerNotifications(uintptr_t queue, uint32_t flags)
{
    return request(POWER_REQUEST, queue, flags);
}

int StopPowerNotifications(uintptr_t h)
{
    return release_of(h, POWER_REQUEST, POWER_REQUEST);
}

/* Every device class is reported, and fAll has nothing to add: no device is attached before the
 * first PostDeviceNotification. */
uintptr_t RequestDeviceNotifications(const void *devclass, uintptr_t queue, int all)
{
    (void)devclass;
    (void)all;
    return request(DEVICE_REQUEST, queue, 0);
}

int StopDeviceNotifications(uintptr_t h)
{
    return release_of(h, DEVICE_REQUEST, DEVICE_REQUEST);
}

uintptr_t CreateEvent(const void *attributes, int manualReset, int initialState, const char *name)
{
    (void)attributes;
    (void)name;
    struct object o = { .kind = EVENT, .manual = manualReset, .signalled = initialState };
    return add(o);
}

int EventModify(uintptr_t h, uint32_t action)
{
    pthread_mutex_lock(&lock);
    struct object *e = get(h, EVENT);
    int ok = e && (action == EVENT_SET || action == EVENT_RESET);
    if (ok) {
        e->signalled = action == EVENT_SET;
        pthread_cond_broadcast(&changed);
    }
    pthread_mutex_unlock(&lock);
    if (!ok)
        errno = EINVAL;
    return ok;
}

int CloseHandle(uintptr_t h)
{
    return release_of(h, EVENT, QUEUE);
}

/* Waits until one of the queues holds a message or one of the events is set, and returns the
 * lowest such index; an auto-reset event is cleared by the wait. Waiting for all is not done. */
uint32_t WaitForMultipleObjects(int count, const uintptr_t *handles, int waitAll, uint32_t ms)
{
    struct timespec ts, *deadline = deadline_in(ms, &ts);
    uint32_t result;
    pthread_mutex_lock(&lock);
    do {
        result = waitAll ? WAIT_FAILED : WAIT_TIMEOUT;
        for (int i = 0; i < count && result == WAIT_TIMEOUT; i++) {
            struct object *q = get(handles[i], QUEUE), *e = get(handles[i], EVENT);
            if (!q && !e)
                result = WAIT_FAILED;
            else if (q ? q->first != NULL : e->signalled) {
                if (e && !e->manual)
                    e->signalled = 0;
                result = (uint32_t)i;
            }
        }
    } while (result == WAIT_TIMEOUT && ms && wait_for_change(deadline));
    pthread_mutex_unlock(&lock);
    if (result == WAIT_FAILED)
        errno = EINVAL;
    return result;
}

void *LocalAlloc(uint32_t flags, uint32_t bytes)
{
    return (flags & LMEM_ZEROINIT) ? calloc(1, bytes) : malloc(bytes);
}

void *LocalFree(void *memory)
{
    free(memory);
    return NULL;
}

/* Posts one message to the queue of each request of that kind that passes the flags test. */
static int post_to_requests(enum kind kind, uint32_t message, const void *data, uint32_t size)
{
    int reached = 0;
    pthread_mutex_lock(&lock);
    for (uint32_t i = 1; i <= MAX_HANDLES; i++)
        if (objects[i].kind == kind && (kind == DEVICE_REQUEST || (objects[i].flags & message)))
            reached += post(get(objects[i].queue, QUEUE), data, size);
    pthread_cond_broadcast(&changed);
    pthread_mutex_unlock(&lock);
    return reached;
}

int PostPowerBroadcast(uint32_t message, uint32_t flags)
{
    uint32_t broadcast[3] = { message, flags, 0 }; /* Message, Flags, Length of no name */
    return post_to_requests(POWER_REQUEST, message, broadcast, sizeof broadcast);
}

int PostDeviceNotification(const uint16_t *name, int attached)
{
    /* DEVDETAIL: guidDevClass (16 bytes), dwReserved, fAttached, cbName, then the name with its
     * terminator, cbName bytes of UTF-16. */
    unsigned char detail[512] = { 0 };
    uint32_t length = 0;
    while (name[length])
        length++;
    uint32_t cbName = (length + 1) * 2;
    if (28 + cbName > sizeof detail)
        return 0;
    int32_t fAttached = attached != 0;
    memcpy(detail + 20, &fAttached, 4);
    memcpy(detail + 24, &cbName, 4);
    memcpy(detail + 28, name, length * 2);
    return post_to_requests(DEVICE_REQUEST, 0, detail, 28 + cbName);
}
