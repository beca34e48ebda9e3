/*
 * Stand-in for the native SYSALIX adapter driver "BasicSYSALIX.dll" (outside code that can't be had).
 * It plays the driver, the scanned USB adapters and one HART device behind them, with only the
 * functions that SYSALIXCommDrv.CGDCComm calls. Built with gcc into a shared library named
 * BasicSYSALIX.dll, next to SYSALIXCommDrv.dll.
 *
 * Environment: SYSALIX_ADAPTERS        number of adapters the scan finds (default 1, 0 = none)
 *              SYSALIX_DELAYED_OBJECTS comma list of objects that answer with a delayed response
 */
#include <pthread.h>
#include <stdlib.h>
#include <string.h>
#include <stdio.h>
#include <unistd.h>

#define MAX_DATA 128
#define MAX_ADAPTERS 8
#define MAX_OBJECTS 64

enum { HEX = 0, EZ_USB = 1, CY_USB = 2 };
enum { STANDARD_REQUEST = 5, BROADCAST = 7 };

#define OK 0
#define UNKNOWN_HEX_ADDRESS 100100
#define UNKNOWN_USB_ADDRESS 100101
#define ADAPTER_NOT_LOGGED_IN 100108
#define ADAPTER_NOT_READY 100109
#define ACYCLIC_OPERATION 100208

/* connection status bits */
#define FW_DOWNLOAD_DONE 0x0004
#define ADAPTER_CONNECTED 0x0010
#define ADAPTER_LOGGED_IN 0x0020
/* acyclic communication status bits */
#define WAIT_DELAYED_RESPONSE 0x0040

#define DELAY_MS 400

typedef struct { int usbNo; int hexPort; int type; char usbName[13]; } TAdapterInfo;
typedef struct { int type; int objectNo; int subNo; int controlByte; int dataCount; unsigned char data[MAX_DATA]; } TAcyclicRequest;
typedef struct { int error; int objectNo; int subNo; int controlByte; int delay; int dataCount; unsigned char data[MAX_DATA]; } TAcyclicResponse;

typedef void (*AcyclicCallback)(void *object, int index, TAcyclicResponse *response);
typedef void (*EventCallback)(void *object, void *sysalixEvent);

typedef struct { int used; int objectNo; int subNo; int count; unsigned char data[MAX_DATA]; } TObject;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static TAdapterInfo scanned[MAX_ADAPTERS];
static int scannedCount;
static int selected = -1;           /* scanned adapter in slot 0 */
static int loggedIn;
static unsigned short commStatus;
static TObject objects[MAX_OBJECTS];
static unsigned long generation; /* bumped by load and unload, so a delayed answer of an old load is dropped */

/* HART command 0 identity record of the played device: 254, manufacturer, device type, preambles,
   universal and device revision, software and hardware revision, flags, device id. */
static const unsigned char identity[] = { 0xFE, 0x26, 0xA5, 0x05, 0x05, 0x01, 0x02, 0x10, 0x00, 0x12, 0x34, 0x56 };

static TObject *find_object(int objectNo, int subNo, int create)
{
    for (int i = 0; i < MAX_OBJECTS; i++)
        if (objects[i].used && objects[i].objectNo == objectNo && objects[i].subNo == subNo)
            return &objects[i];
    if (!create)
        return NULL;
    for (int i = 0; i < MAX_OBJECTS; i++)
        if (!objects[i].used) {
            objects[i].used = 1;
            objects[i].objectNo = objectNo;
            objects[i].subNo = subNo;
            return &objects[i];
        }
    return NULL;
}

static void reset_device(void)
{
    memset(objects, 0, sizeof objects);
    TObject *cmd0 = find_object(14033, 29, 1);
    cmd0->count = sizeof identity;
    memcpy(cmd0->data, identity, sizeof identity);
}

static int is_delayed(int objectNo)
{
    const char *list = getenv("SYSALIX_DELAYED_OBJECTS");
    while (list && *list) {
        char *end;
        long value = strtol(list, &end, 10);
        if (end != list && value == objectNo)
            return 1;
        list = strchr(list, ',');
        if (list)
            list++;
    }
    return 0;
}

int BGDC_BasicSYSALIXVersion(char *buffer)
{
    strcpy(buffer, "1.4.5");
    return OK;
}

int BGDC_ScanUSB(void)
{
    const char *count = getenv("SYSALIX_ADAPTERS");
    int n = count ? atoi(count) : 1;
    if (n < 0) n = 0;
    if (n > MAX_ADAPTERS) n = MAX_ADAPTERS;
    pthread_mutex_lock(&lock);
    scannedCount = n;
    for (int i = 0; i < n; i++) {
        scanned[i].usbNo = i;
        scanned[i].hexPort = 0x10 + i;
        scanned[i].type = i % 2 == 0 ? EZ_USB : CY_USB;
        snprintf(scanned[i].usbName, sizeof scanned[i].usbName, "SYSALIX-%d", i + 1);
    }
    pthread_mutex_unlock(&lock);
    return n;
}

int BGDC_ScanAdapter(int arraySize, TAdapterInfo *adapters)
{
    int n = arraySize < scannedCount ? arraySize : scannedCount;
    memcpy(adapters, scanned, n * sizeof(TAdapterInfo));
    return n;
}

static void reset_driver(void)
{
    pthread_mutex_lock(&lock);
    selected = -1;
    loggedIn = 0;
    commStatus = 0;
    generation++;
    reset_device();
    pthread_mutex_unlock(&lock);
}

void BGDC_DriverLoad(int adapterCount, int enableLogFile, const char *path, EventCallback callback, void *object)
{
    reset_driver();
}

void BGDC_DriverUnload(void)
{
    reset_driver();
}

int BGDC_SelectAdapter(int index, int type, int address, int ignoreLock)
{
    for (int i = 0; i < scannedCount; i++) {
        int port = type == HEX ? scanned[i].hexPort : scanned[i].usbNo;
        if (port == address) {
            selected = i;
            loggedIn = 0;
            return OK;
        }
    }
    return type == HEX ? UNKNOWN_HEX_ADDRESS : UNKNOWN_USB_ADDRESS;
}

int BGDC_IsAdapterReadyForUse(int index)
{
    return selected >= 0 ? 1 : 0;
}

int BGDC_IsAdapterLoggedIn(int index)
{
    if (selected < 0)
        return ADAPTER_NOT_READY;
    return loggedIn;
}

int BGDC_SetToken(int index, int token, int nextToken)
{
    if (selected < 0)
        return ADAPTER_NOT_READY;
    loggedIn = !(token == 31 && nextToken == 31);
    return OK;
}

unsigned short BGDC_ConnectionStatus(int index)
{
    if (selected < 0)
        return 0;
    return ADAPTER_CONNECTED | FW_DOWNLOAD_DONE | (loggedIn ? ADAPTER_LOGGED_IN : 0);
}

unsigned short BGDC_AcyclicCommunicationStatus(int index)
{
    return commStatus;
}

int BGDC_AdapterFirmwareVersion(int index, char *version)
{
    if (selected < 0)
        return ADAPTER_NOT_READY;
    strcpy(version, scanned[selected].type == CY_USB ? "2.10" : "1.07");
    return OK;
}

int BGDC_SetAcyclicParameter(int maxAcyclicRetries)
{
    return OK;
}

typedef struct { TAcyclicResponse response; AcyclicCallback callback; void *object; unsigned long generation; } TDelayed;

static void *answer_delayed(void *argument)
{
    TDelayed *delayed = argument;
    usleep(DELAY_MS * 1000);
    pthread_mutex_lock(&lock);
    int current = delayed->generation == generation;
    if (current)
        commStatus &= ~WAIT_DELAYED_RESPONSE;
    pthread_mutex_unlock(&lock);
    if (current)
        delayed->callback(delayed->object, 0, &delayed->response);
    free(delayed);
    return NULL;
}

int BGDC_SendAcyclicRequest(int index, TAcyclicRequest *request, AcyclicCallback callback, void *object)
{
    TAcyclicResponse response;
    memset(&response, 0, sizeof response);

    pthread_mutex_lock(&lock);
    if (selected < 0) {
        pthread_mutex_unlock(&lock);
        return ADAPTER_NOT_READY;
    }
    if (!loggedIn) {
        pthread_mutex_unlock(&lock);
        return ADAPTER_NOT_LOGGED_IN;
    }
    int count = request->dataCount < 0 ? 0 : request->dataCount > MAX_DATA ? MAX_DATA : request->dataCount;
    if (request->type == BROADCAST) {
        /* object 32768 sub 0 control 3 is the warm start; it is stored like any other write */
        TObject *stored = find_object(request->objectNo, request->subNo, 1);
        if (stored) {
            stored->count = count;
            memcpy(stored->data, request->data, count);
        }
        pthread_mutex_unlock(&lock);
        return OK;
    }

    response.objectNo = request->objectNo;
    response.subNo = request->subNo;
    response.controlByte = request->controlByte;
    TObject *stored = find_object(request->objectNo, request->subNo, 0);
    if (!stored) {
        response.error = ACYCLIC_OPERATION;
    } else if (is_delayed(request->objectNo)) {
        TDelayed *delayed = malloc(sizeof *delayed);
        delayed->response = response;
        delayed->response.dataCount = stored->count;
        memcpy(delayed->response.data, stored->data, stored->count);
        delayed->callback = callback;
        delayed->object = object;
        delayed->generation = generation;
        response.controlByte = 1;
        response.delay = DELAY_MS;
        commStatus |= WAIT_DELAYED_RESPONSE;
        pthread_t thread;
        pthread_create(&thread, NULL, answer_delayed, delayed);
        pthread_detach(thread);
    } else {
        response.dataCount = stored->count;
        memcpy(response.data, stored->data, stored->count);
    }
    pthread_mutex_unlock(&lock);
    callback(object, 0, &response);
    return OK;
}
