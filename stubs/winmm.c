/* Stand-in for Windows' multimedia timer (winmm.dll), built as libwinmm.so for Mono.
   Only timeSetEvent and timeKillEvent, the two calls Form1 makes. Each timer is a thread
   that sleeps `delay` ms and calls the callback, until timeKillEvent clears its flag. */
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <time.h>

#define TIME_PERIODIC 1
#define MAX_TIMERS 64

typedef void (*TimerProc)(uint32_t id, uint32_t msg, uint32_t user, uint32_t dw1, uint32_t dw2);

typedef struct {
    uint32_t id, delay, user, flags;
    TimerProc proc;
    volatile int alive;
} Timer;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Timer *timers[MAX_TIMERS];
static uint32_t next_id = 1;

static void *run(void *arg)
{
    Timer *t = arg;
    struct timespec ts = { t->delay / 1000, (long)(t->delay % 1000) * 1000000L };
    do {
        nanosleep(&ts, NULL);
        if (!t->alive) break;
        t->proc(t->id, 0, t->user, 0, 0);
    } while (t->alive && (t->flags & TIME_PERIODIC));
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_TIMERS; i++)
        if (timers[i] == t) timers[i] = NULL;
    pthread_mutex_unlock(&lock);
    free(t);
    return NULL;
}

uint32_t timeSetEvent(uint32_t delay, uint32_t resolution, TimerProc proc, uint32_t user, uint32_t flags)
{
    Timer *t = calloc(1, sizeof *t);
    pthread_t th;
    int slot = -1;
    uint32_t id;
    (void)resolution;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_TIMERS && slot < 0; i++)
        if (!timers[i]) slot = i;
    if (slot < 0) {
        pthread_mutex_unlock(&lock);
        free(t);
        return 0;
    }
    t->id = id = next_id++;
    t->delay = delay;
    t->user = user;
    t->flags = flags;
    t->proc = proc;
    t->alive = 1;
    timers[slot] = t;
    pthread_mutex_unlock(&lock);
    if (pthread_create(&th, NULL, run, t) != 0) {
        pthread_mutex_lock(&lock);
        timers[slot] = NULL;
        pthread_mutex_unlock(&lock);
        free(t);
        return 0;
    }
    pthread_detach(th);
    return id;
}

/* Does not wait for the thread, so a callback may kill its own timer. */
uint32_t timeKillEvent(uint32_t id)
{
    uint32_t res = 97; /* MMSYSERR_INVALPARAM */
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_TIMERS; i++)
        if (timers[i] && timers[i]->id == id) {
            timers[i]->alive = 0;
            timers[i] = NULL;
            res = 0;
        }
    pthread_mutex_unlock(&lock);
    return res;
}
