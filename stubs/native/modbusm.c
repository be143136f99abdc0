/* Stand-in for the native Modbus driver modbusm.dll and for the controllers behind it: a plain
   simulated device, not the maker's driver. The dllmap in dllmap.config maps each decorated name
   (_PollMODBUS@8, ...) to the plain function here.
   - Each controller address 1 to 247 has 65536 registers of 16 bits, zero at start, shared by
     every connection of the process.
   - A poll reads Length registers at Address of SlaveId; function 16 (WriteMODBUS) writes them and
     is answered with the registers as they then stand. The answer is kept for MODBUSResponse and
     the connection's callback is called. Another address gets no answer: MODBUSResponse then
     returns MB_NO_ANSWER, the time-out result.
   - ConnectDDS over TCP (a server address given) succeeds only when a TCP connection to that
     address and port opens, as the serial-to-Ethernet converter; over serial when the port
     number is 1 or more.
   - Event mode: DeviceReportEvent, the one export that the real driver lacks, is the device side:
     it hands a controller event (address, kind, data) to every connection in event mode, whose
     MODBUSResponse then returns it with SlaveId = address and CmdId = kind. StopEventMode is answered
     too (the callback, 20 ms later from another thread), so a wait for events ends; events
     received before stay to be taken.
   - Modem: one line device; dialling it connects.
   - Timeouts, serial settings, password and debug level are stored and success returned. */
#include <arpa/inet.h>
#include <netinet/in.h>
#include <pthread.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>

#define MB_NO_ANSWER 0x107
#define MB_NOT_CONNECTED 1
#define MAX_CONNECTIONS 32
#define MAX_ANSWER 256
#define MAX_EVENTS 32
#define MODEM_NAME "Modem Stand-in"

typedef struct { unsigned char SlaveId, CmdId; short Address, Length; int BaudRate; } ModbusMsg;
typedef struct { int dwBaudRate; unsigned char bParity, bStopBits, bDataBits; short handshake_RTS, handshake_DTR; int RTS_Delay; } SerialConfig;
typedef struct { char PhoneNumber[50]; int hWnd, ConnectMsg; short Protocol; int Timeout; } DialParams;
typedef struct { unsigned char Byte1, Byte2, Byte3, Byte4; int Activated; } PasswordParams;
typedef void (*Callback)(void);

typedef struct { ModbusMsg msg; short data[MAX_ANSWER]; int count; } Answer;

typedef struct {
    int used, socket, timeout, eventMode, answered, eventCount;
    Callback callback;
    SerialConfig serial;
    PasswordParams password;
    Answer answer;
    Answer events[MAX_EVENTS];
} Connection;

static unsigned short registers[248][65536];
static Connection connections[MAX_CONNECTIONS + 1];
static int debugLevel;
static char callState[64] = "Idle";
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static Connection *find(int id)
{
    return (id >= 1 && id <= MAX_CONNECTIONS && connections[id].used) ? &connections[id] : NULL;
}

static int open_connection(int socket)
{
    int id;
    pthread_mutex_lock(&lock);
    for (id = 1; id <= MAX_CONNECTIONS && connections[id].used; id++) ;
    if (id > MAX_CONNECTIONS) id = -1;
    else {
        memset(&connections[id], 0, sizeof(Connection));
        connections[id].used = 1;
        connections[id].socket = socket;
    }
    pthread_mutex_unlock(&lock);
    return id;
}

static void call_back(int id)
{
    Callback callback;
    pthread_mutex_lock(&lock);
    callback = find(id) ? connections[id].callback : NULL;
    pthread_mutex_unlock(&lock);
    if (callback) callback();
}

int Get_Modbus_DLL_Revision(void) { return 1; }
void setDebugLevel(int level) { debugLevel = level; }

int ConnectDDS(int address, int port, int timeout, const SerialConfig *serial, int protocol, const PasswordParams *password)
{
    int socket_fd = -1, id;
    if (address != 0) {
        struct sockaddr_in server;
        memset(&server, 0, sizeof server);
        server.sin_family = AF_INET;
        server.sin_addr.s_addr = (in_addr_t)address;
        server.sin_port = htons((unsigned short)port);
        socket_fd = socket(AF_INET, SOCK_STREAM, 0);
        if (socket_fd < 0) return -1;
        if (connect(socket_fd, (struct sockaddr *)&server, sizeof server) != 0) { close(socket_fd); return -1; }
    } else if (port < 1) return -1;
    id = open_connection(socket_fd);
    if (id < 0) { if (socket_fd >= 0) close(socket_fd); return -1; }
    connections[id].timeout = timeout;
    if (address == 0 && serial) connections[id].serial = *serial;
    if (password) connections[id].password = *password;
    return id;
}

short CloseConnection(int id)
{
    Connection *c;
    pthread_mutex_lock(&lock);
    c = find(id);
    if (c) {
        if (c->socket >= 0) close(c->socket);
        c->used = 0;
    }
    pthread_mutex_unlock(&lock);
    return c ? 0 : -1;
}

void SetCallback(int id, Callback callback)
{
    pthread_mutex_lock(&lock);
    if (find(id)) connections[id].callback = callback;
    pthread_mutex_unlock(&lock);
}

int setTimeout(int id, int timeout)
{
    Connection *c = find(id);
    if (!c) return MB_NOT_CONNECTED;
    c->timeout = timeout;
    return 0;
}

short setSerialCfg(int id, const SerialConfig *serial)
{
    Connection *c = find(id);
    if (!c) return MB_NOT_CONNECTED;
    c->serial = *serial;
    return 0;
}

int setPassword(int id, const PasswordParams *password)
{
    Connection *c = find(id);
    if (!c) return MB_NOT_CONNECTED;
    c->password = *password;
    return 0;
}

/* Reads (or, for a write, first writes) the registers and keeps the answer. */
static int transact(int id, const ModbusMsg *msg, const short *data)
{
    Connection *c;
    int i, answered = 0;
    pthread_mutex_lock(&lock);
    c = find(id);
    if (!c) { pthread_mutex_unlock(&lock); return MB_NOT_CONNECTED; }
    c->answered = 0;
    if (msg->SlaveId >= 1 && msg->SlaveId <= 247) {
        int count = msg->Length < 0 ? 0 : msg->Length > MAX_ANSWER ? MAX_ANSWER : msg->Length;
        unsigned short *device = registers[msg->SlaveId];
        for (i = 0; data && i < count; i++) device[(unsigned short)(msg->Address + i)] = data[i];
        c->answer.msg = *msg;
        c->answer.count = count;
        for (i = 0; i < count; i++) c->answer.data[i] = device[(unsigned short)(msg->Address + i)];
        c->answered = answered = 1;
    }
    pthread_mutex_unlock(&lock);
    if (answered) call_back(id);
    return 0;
}

int PollMODBUS(int id, ModbusMsg *msg) { return transact(id, msg, NULL); }
int WriteMODBUS(int id, ModbusMsg *msg, short *data) { return transact(id, msg, data); }

/* The kept answer, else the next controller event received; size holds the room in data and
   receives the number of registers given. */
int MODBUSResponse(int id, ModbusMsg *msg, short *data, short *size)
{
    Connection *c;
    Answer *answer = NULL;
    int result = MB_NO_ANSWER;
    pthread_mutex_lock(&lock);
    c = find(id);
    if (!c) result = MB_NOT_CONNECTED;
    else if (c->answered) { answer = &c->answer; c->answered = 0; }
    else if (c->eventCount > 0) answer = &c->events[0];
    if (answer) {
        int count = answer->count < *size ? answer->count : *size;
        *msg = answer->msg;
        memcpy(data, answer->data, count * sizeof(short));
        *size = count;
        result = 0;
        if (answer != &c->answer) memmove(&c->events[0], &c->events[1], --c->eventCount * sizeof(Answer));
    } else *size = 0;
    pthread_mutex_unlock(&lock);
    return result;
}

int StartEventMode(int id)
{
    Connection *c = find(id);
    if (!c) return MB_NOT_CONNECTED;
    c->eventMode = 1;
    return 0;
}

/* The converter's answer to the stop command, a moment later on the line's own thread. */
static void *answer_stop(void *id)
{
    usleep(20000);
    call_back((int)(long)id);
    return NULL;
}

int StopEventMode(int id)
{
    pthread_t thread;
    Connection *c = find(id);
    if (!c) return MB_NOT_CONNECTED;
    c->eventMode = 0;
    if (pthread_create(&thread, NULL, answer_stop, (void *)(long)id) == 0) pthread_detach(thread);
    return 0;
}

/* Device side: a controller reports an event. Returns the number of connections it reached. */
int DeviceReportEvent(int address, int kind, const short *data, int length)
{
    int id, reached[MAX_CONNECTIONS + 1], count = 0, i;
    if (length < 0) length = 0;
    if (length > MAX_ANSWER) length = MAX_ANSWER;
    pthread_mutex_lock(&lock);
    for (id = 1; id <= MAX_CONNECTIONS; id++) {
        Connection *c = &connections[id];
        if (c->used && c->eventMode && c->eventCount < MAX_EVENTS) {
            Answer *event = &c->events[c->eventCount++];
            memset(&event->msg, 0, sizeof(ModbusMsg));
            event->msg.SlaveId = (unsigned char)address;
            event->msg.CmdId = (unsigned char)kind;
            event->msg.Length = (short)length;
            event->count = length;
            for (i = 0; i < length; i++) event->data[i] = data[i];
            reached[count++] = id;
        }
    }
    pthread_mutex_unlock(&lock);
    for (i = 0; i < count; i++) call_back(reached[i]);
    return count;
}

int NumberOfLineDevices(void) { return 1; }

int GetLineDeviceName(short device, char *buffer, int length)
{
    if (device != 0 || length < 1) return -1;
    strncpy(buffer, MODEM_NAME, length - 1);
    buffer[length - 1] = 0;
    return 0;
}

int DialCall(int device, const DialParams *dial)
{
    int id = device == 0 ? open_connection(-1) : -1;
    strcpy(callState, id > 0 ? "Connected!" : "Idle");
    return id;
}

void GetCallState(char *buffer, int length)
{
    if (length < 1) return;
    strncpy(buffer, callState, length - 1);
    buffer[length - 1] = 0;
}

void AbortTheCall(int id)
{
    CloseConnection(id);
    strcpy(callState, "Idle");
}
