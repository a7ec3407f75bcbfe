/* Stand-in for MAPI's mapi32 library (Outlook's MAPI), for running Mapi.NET under Mono on Linux.
   No MAPI subsystem exists here: the memory functions do their real work (MAPIAllocateMore
   chains blocks to their parent, MAPIFreeBuffer frees a parent with its chain, FreeProws and
   FreePadrlist free row sets and address lists), MAPIInitialize/MAPIUninitialize count, and
   MAPILogonEx and MAPIAdminProfiles answer MAPI_E_LOGON_FAILED / MAPI_E_NOT_INITIALIZED as
   MAPI does where no profile exists. No store, folder or message is emulated.
   Types follow the x64 MAPI layouts: ULONG and HRESULT are 32-bit. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <pthread.h>

typedef uint32_t ULONG;
typedef int32_t HRESULT;

#define S_OK 0
#define MAPI_E_NOT_ENOUGH_MEMORY ((HRESULT)0x8007000E)
#define MAPI_E_INVALID_PARAMETER ((HRESULT)0x80070057)
#define MAPI_E_LOGON_FAILED ((HRESULT)0x80040111)
#define MAPI_E_NOT_INITIALIZED ((HRESULT)0x80040605)

/* Every block has a header in front: the next block of its chain. */
typedef struct block { struct block *next; uint64_t pad; } block;
#define HDR(p) ((block *)((char *)(p) - sizeof(block)))
#define DATA(b) ((void *)((char *)(b) + sizeof(block)))

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int init_count = 0;

HRESULT MAPIAllocateBuffer(ULONG size, void **buffer)
{
    if (!buffer) return MAPI_E_INVALID_PARAMETER;
    block *b = calloc(1, sizeof(block) + (size ? size : 1));
    if (!b) { *buffer = NULL; return MAPI_E_NOT_ENOUGH_MEMORY; }
    *buffer = DATA(b);
    return S_OK;
}

HRESULT MAPIAllocateMore(ULONG size, void *parent, void **buffer)
{
    if (!buffer || !parent) return MAPI_E_INVALID_PARAMETER;
    block *b = calloc(1, sizeof(block) + (size ? size : 1));
    if (!b) { *buffer = NULL; return MAPI_E_NOT_ENOUGH_MEMORY; }
    pthread_mutex_lock(&lock);
    block *p = HDR(parent);
    b->next = p->next;
    p->next = b;
    pthread_mutex_unlock(&lock);
    *buffer = DATA(b);
    return S_OK;
}

ULONG MAPIFreeBuffer(void *buffer)
{
    if (!buffer) return S_OK;
    block *b = HDR(buffer);
    while (b) { block *n = b->next; free(b); b = n; }
    return S_OK;
}

/* SRowSet / ADRLIST: ULONG count, then entries {ULONG pad; ULONG cValues; SPropValue *props}. */
typedef struct { ULONG pad; ULONG cValues; void *props; } row;
typedef struct { ULONG count; ULONG pad; row rows[]; } rowset;

static void free_rows(rowset *s)
{
    if (!s) return;
    for (ULONG i = 0; i < s->count; i++) MAPIFreeBuffer(s->rows[i].props);
    MAPIFreeBuffer(s);
}

void FreeProws(rowset *rows) { free_rows(rows); }
void FreePadrlist(rowset *list) { free_rows(list); }

HRESULT MAPIInitialize(void *init)
{
    (void)init;
    pthread_mutex_lock(&lock);
    init_count++;
    pthread_mutex_unlock(&lock);
    return S_OK;
}

void MAPIUninitialize(void)
{
    pthread_mutex_lock(&lock);
    if (init_count > 0) init_count--;
    pthread_mutex_unlock(&lock);
}

HRESULT MAPILogonEx(void *hwnd, const char *profile, const char *password, ULONG flags, void **session)
{
    (void)hwnd; (void)profile; (void)password; (void)flags;
    if (session) *session = NULL;
    if (init_count == 0) return MAPI_E_NOT_INITIALIZED;
    return MAPI_E_LOGON_FAILED;
}

HRESULT MAPIAdminProfiles(ULONG flags, void **profadmin)
{
    (void)flags;
    if (profadmin) *profadmin = NULL;
    if (init_count == 0) return MAPI_E_NOT_INITIALIZED;
    return MAPI_E_LOGON_FAILED;
}
