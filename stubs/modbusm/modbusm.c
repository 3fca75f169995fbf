/*
 * Stand-in for the Modbus driver modbusm.dll that 004_UC's ModuleModBus calls through Declare,
 * built to libmodbusm.so and mapped by <dllmap>/<dllentry> in UC.exe.config (the Declare aliases
 * such as _PollMODBUS@8 map to the plain names below). The Modbus work is done by libmodbus.
 *
 * Links: ConnectDDS with a non-zero address (network order) opens Modbus TCP to address:port;
 * with address 0 it opens COM<port> as Modbus RTU, the device path of COM<n> taken from the
 * environment variable MODBUSM_COM<n> (a socat pty pair stands for the cable). Modem line devices
 * are MODBUSM_LINE0, MODBUSM_LINE1, ... = "<name>=<host>:<port>": dialing connects to that
 * loopback address (the telephone network), over which Modbus TCP is spoken.
 * Requests go out on one worker thread per connection; the answer, or the error, is queued for
 * MODBUSResponse (a new request drops answers left unread or still on their way) and the
 * SetCallback function is called. Results: 0 answer, 0x100 + exception code when the device
 * answered with a Modbus exception (0x103 also for more registers than a frame holds), 0x10A link
 * failure, 0x10B no answer (timeout). PollMODBUS/WriteMODBUS return 0 when sent, else 0x10A.
 * Register numbers on the wire are the control's TPLCmd - 1.
 * Event mode: the driver reads frames that a controller sends by itself, each one a read-input-
 * registers answer (RTU: slave, 0x04, byte count, words, CRC; TCP: MBAP header + the same PDU),
 * and hands each one on as an answer (CmdId 4, Address 0, Length = word count).
 */
#define _GNU_SOURCE
#include <arpa/inet.h>
#include <errno.h>
#include <modbus.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/select.h>
#include <termios.h>
#include <unistd.h>

typedef struct { uint8_t SlaveId, CmdId; int16_t Address, Length; int32_t BaudRate; } ModbusMsg;
typedef struct {
    int32_t dwBaudRate;
    uint8_t bParity, bStopBits, bDataBits;
    int16_t handshake_RTS, handshake_DTR;
    int32_t RTS_Delay;
} SerialConfig;
typedef struct {
    char PhoneNumber[50];
    int32_t hWnd, ConnectMsg;
    int16_t Protocol;
    int32_t Timeout;
} DialParams;
typedef struct { uint8_t Byte1, Byte2, Byte3, Byte4; int32_t Activated; } PasswordParams;

#define MAXCONN 16
#define MAXQ 64
#define LINK_FAILED 0x10A
#define NO_ANSWER 0x10B

typedef struct { ModbusMsg msg; uint16_t data[MODBUS_MAX_READ_REGISTERS]; int count, result; } Answer;

typedef struct {
    int used, rtu, dial, eventMode, stop, timeoutMs, hasJob, qHead, qCount, evLen;
    char dev[256];
    SerialConfig cfg;
    PasswordParams password;
    modbus_t *ctx;
    pthread_t worker;
    pthread_mutex_t mu, io; /* mu: the fields; io: the link, held by whoever uses ctx */
    pthread_cond_t cv;
    Answer job;
    int jobTimeoutMs;
    Answer q[MAXQ];
    uint8_t ev[2 * MODBUS_MAX_ADU_LENGTH];
    void (*callback)(void);
} Conn;

static Conn conns[MAXCONN];
static pthread_mutex_t connsMu = PTHREAD_MUTEX_INITIALIZER;
static int debugLevel;
static char callState[128] = "IDLE";
static int callId;

static void dbg(int level, const char *fmt, ...)
{
    va_list ap;
    if (debugLevel < level)
        return;
    va_start(ap, fmt);
    fputs("modbusm: ", stderr);
    vfprintf(stderr, fmt, ap);
    fputc('\n', stderr);
    va_end(ap);
}

static Conn *get(int id)
{
    Conn *c;
    pthread_mutex_lock(&connsMu);
    c = id >= 1 && id <= MAXCONN && conns[id - 1].used ? &conns[id - 1] : NULL;
    pthread_mutex_unlock(&connsMu);
    return c;
}

static void setCallState(int id, const char *text, const char *number)
{
    pthread_mutex_lock(&connsMu);
    if (id == callId) {
        snprintf(callState, sizeof callState, "%s%s%s", text, number ? " " : "", number ? number : "");
        dbg(1, "call %d: %s", id, callState);
    }
    pthread_mutex_unlock(&connsMu);
}

static void setTimeoutMs(modbus_t *ctx, int ms)
{
    if (ms > 0)
        modbus_set_response_timeout(ctx, ms / 1000, (ms % 1000) * 1000);
}

static int resultOf(int err)
{
    if (err > MODBUS_ENOBASE && err <= MODBUS_ENOBASE + 0x0B)
        return 0x100 + (err - MODBUS_ENOBASE);
    if (err == EMBMDATA) /* more registers than a frame holds */
        return 0x100 + MODBUS_EXCEPTION_ILLEGAL_DATA_VALUE;
    return err == ETIMEDOUT ? NO_ANSWER : LINK_FAILED;
}

/* The control's callback runs on a thread of its own that then ends: Mono attaches a native
   thread that calls a delegate, and an attached thread still parked here would hold up Mono's exit. */
static void *callBack(void *cb)
{
    ((void (*)(void))cb)();
    return NULL;
}

/* Queue an answer (the caller holds c->mu) and tell the control through its callback. */
static void deliver(Conn *c, Answer *a)
{
    void (*cb)(void) = c->callback;
    pthread_t t;
    pthread_attr_t attr;
    if (c->qCount == MAXQ) {
        c->qHead = (c->qHead + 1) % MAXQ;
        c->qCount--;
    }
    c->q[(c->qHead + c->qCount++) % MAXQ] = *a;
    dbg(2, "answer slave %d fc 0x%02X TPLCmd %d length %d result 0x%X", a->msg.SlaveId, a->msg.CmdId,
        a->msg.Address, a->msg.Length, a->result);
    if (cb) {
        pthread_attr_init(&attr);
        pthread_attr_setdetachstate(&attr, PTHREAD_CREATE_DETACHED);
        pthread_create(&t, &attr, callBack, (void *)cb);
        pthread_attr_destroy(&attr);
    }
}

static void serialSpeed(modbus_t *ctx, int baud)
{
    static const struct { int baud; speed_t s; } speeds[] = {
        { 1200, B1200 }, { 2400, B2400 }, { 4800, B4800 }, { 9600, B9600 }, { 19200, B19200 },
        { 38400, B38400 }, { 57600, B57600 }, { 115200, B115200 } };
    struct termios t;
    int fd = modbus_get_socket(ctx);
    for (size_t i = 0; i < sizeof speeds / sizeof speeds[0]; i++)
        if (speeds[i].baud == baud && tcgetattr(fd, &t) == 0) {
            cfsetispeed(&t, speeds[i].s);
            cfsetospeed(&t, speeds[i].s);
            tcsetattr(fd, TCSANOW, &t);
        }
}

/* One request on the wire: read input/holding registers (4, 3) or write multiple registers (0x10). */
static void execute(Conn *c, Answer *a, int timeoutMs)
{
    ModbusMsg *m = &a->msg;
    int reg = (uint16_t)m->Address - 1, n = m->Length, rc;
    modbus_flush(c->ctx);
    modbus_set_slave(c->ctx, m->SlaveId);
    setTimeoutMs(c->ctx, timeoutMs);
    if (c->rtu && m->BaudRate)
        serialSpeed(c->ctx, m->BaudRate);
    dbg(2, "send slave %d fc 0x%02X register 0x%04X (TPLCmd %d) count %d", m->SlaveId, m->CmdId, reg,
        m->Address, n);
    if (m->CmdId == MODBUS_FC_READ_INPUT_REGISTERS)
        rc = modbus_read_input_registers(c->ctx, reg, n, a->data);
    else if (m->CmdId == MODBUS_FC_READ_HOLDING_REGISTERS)
        rc = modbus_read_registers(c->ctx, reg, n, a->data);
    else if (m->CmdId == MODBUS_FC_WRITE_MULTIPLE_REGISTERS && c->rtu && m->SlaveId == 0) {
        /* an RTU broadcast is sent and gets no answer */
        uint8_t req[7 + 2 * MODBUS_MAX_WRITE_REGISTERS] = { 0, 0x10, reg >> 8, reg & 0xFF, n >> 8, n & 0xFF, 2 * n };
        for (int i = 0; i < n && i < MODBUS_MAX_WRITE_REGISTERS; i++) {
            req[7 + 2 * i] = a->data[i] >> 8;
            req[8 + 2 * i] = a->data[i] & 0xFF;
        }
        rc = n < 1 || n > MODBUS_MAX_WRITE_REGISTERS ? (errno = EMBMDATA, -1)
                                                     : modbus_send_raw_request(c->ctx, req, 7 + 2 * n);
    } else if (m->CmdId == MODBUS_FC_WRITE_MULTIPLE_REGISTERS)
        rc = modbus_write_registers(c->ctx, reg, n, a->data);
    else
        rc = (errno = EMBXILFUN, -1);
    if (c->rtu && m->BaudRate)
        serialSpeed(c->ctx, c->cfg.dwBaudRate);
    a->count = 0;
    a->result = 0;
    if (rc < 0) {
        a->result = resultOf(errno);
        if (a->result < LINK_FAILED)
            m->CmdId |= 0x80;
        dbg(1, "slave %d TPLCmd %d: %s", m->SlaveId, m->Address, modbus_strerror(errno));
    } else if (m->CmdId != MODBUS_FC_WRITE_MULTIPLE_REGISTERS)
        a->count = m->Length = rc;
}

static uint16_t crc16(const uint8_t *p, int n)
{
    uint16_t crc = 0xFFFF;
    while (n--) {
        crc ^= *p++;
        for (int i = 0; i < 8; i++)
            crc = crc & 1 ? (crc >> 1) ^ 0xA001 : crc >> 1;
    }
    return crc;
}

/* Event mode: wait up to 100 ms for bytes and take out the first whole event frame, if any
   (1), or find the link lost (2). */
static int listenOnce(Conn *c, Answer *a)
{
    int fd = modbus_get_socket(c->ctx), hl = c->rtu ? 1 : 7, n;
    fd_set fds;
    struct timeval tv = { 0, 100000 };
    FD_ZERO(&fds);
    FD_SET(fd, &fds);
    if (select(fd + 1, &fds, NULL, NULL, &tv) == 1) {
        n = read(fd, c->ev + c->evLen, sizeof c->ev - c->evLen);
        if (n <= 0) {
            memset(a, 0, sizeof *a);
            a->result = LINK_FAILED;
            dbg(1, "event mode: link lost");
            return 2;
        }
        c->evLen += n;
    }
    while (c->evLen >= hl + 2) {
        uint8_t *f = c->ev;
        int count = f[hl + 1], len = c->rtu ? 3 + count + 2 : 6 + (f[4] << 8 | f[5]);
        int good = f[hl] == MODBUS_FC_READ_INPUT_REGISTERS && count % 2 == 0 && len <= (int)sizeof c->ev &&
                   (c->rtu || len == hl + 2 + count);
        if (good && c->evLen < len)
            return 0;
        if (good && c->rtu)
            good = crc16(f, len - 2) == (f[len - 2] | f[len - 1] << 8);
        if (!good) { /* not an event frame: skip a byte (RTU) or drop the bytes (TCP) */
            c->evLen = c->rtu ? c->evLen - 1 : 0;
            memmove(c->ev, c->ev + 1, c->evLen);
            continue;
        }
        memset(a, 0, sizeof *a);
        a->msg.SlaveId = f[hl - 1];
        a->msg.CmdId = MODBUS_FC_READ_INPUT_REGISTERS;
        a->count = a->msg.Length = count / 2;
        for (int i = 0; i < a->count; i++)
            a->data[i] = f[hl + 2 + 2 * i] << 8 | f[hl + 3 + 2 * i];
        c->evLen -= len;
        memmove(c->ev, c->ev + len, c->evLen);
        dbg(2, "event from slave %d, %d words", a->msg.SlaveId, a->count);
        return 1;
    }
    return 0;
}

static void *work(void *arg)
{
    Conn *c = arg;
    Answer a;
    if (c->dial) {
        int ok = modbus_connect(c->ctx) == 0;
        setCallState((int)(c - conns) + 1, ok ? "CONNECTED" : "DISCONNECTED", NULL);
    }
    pthread_mutex_lock(&c->mu);
    while (!c->stop) {
        if (c->hasJob) {
            int ms = c->jobTimeoutMs;
            a = c->job;
            c->hasJob = 0;
            pthread_mutex_unlock(&c->mu);
            pthread_mutex_lock(&c->io);
            execute(c, &a, ms);
            pthread_mutex_unlock(&c->io);
            pthread_mutex_lock(&c->mu);
            c->evLen = 0;
            if (!c->hasJob) /* else the control has gone on to a newer request */
                deliver(c, &a);
        } else if (c->eventMode) {
            int got;
            pthread_mutex_unlock(&c->mu);
            pthread_mutex_lock(&c->io);
            got = listenOnce(c, &a);
            pthread_mutex_unlock(&c->io);
            pthread_mutex_lock(&c->mu);
            if (got && c->eventMode && !c->hasJob)
                deliver(c, &a);
            if (got == 2)
                c->eventMode = 0;
        } else
            pthread_cond_wait(&c->cv, &c->mu);
    }
    pthread_mutex_unlock(&c->mu);
    return NULL;
}

static modbus_t *newRtu(const char *dev, const SerialConfig *cfg)
{
    char parity = cfg->bParity == 1 ? 'O' : cfg->bParity == 2 ? 'E' : 'N';
    return modbus_new_rtu(dev, cfg->dwBaudRate, parity, cfg->bDataBits ? cfg->bDataBits : 8,
                          cfg->bStopBits == 2 ? 2 : 1);
}

/* Take a free connection slot for ctx (connected unless dial) and start its worker. */
static int open_(modbus_t *ctx, int dial, int timeoutMs, const PasswordParams *pw)
{
    int id = -1;
    if (ctx == NULL)
        return -1;
    modbus_set_debug(ctx, debugLevel >= 3);
    setTimeoutMs(ctx, timeoutMs);
    if (!dial && modbus_connect(ctx) == -1) {
        dbg(1, "connect failed: %s", modbus_strerror(errno));
        modbus_free(ctx);
        return -1;
    }
    pthread_mutex_lock(&connsMu);
    for (int i = 0; i < MAXCONN && id < 0; i++)
        if (!conns[i].used) {
            Conn *c = &conns[i];
            memset(c, 0, sizeof *c);
            c->used = 1;
            c->ctx = ctx;
            c->dial = dial;
            c->timeoutMs = timeoutMs;
            if (pw)
                c->password = *pw;
            pthread_mutex_init(&c->mu, NULL);
            pthread_mutex_init(&c->io, NULL);
            pthread_cond_init(&c->cv, NULL);
            id = i + 1;
        }
    pthread_mutex_unlock(&connsMu);
    if (id < 0) {
        modbus_close(ctx);
        modbus_free(ctx);
    }
    return id;
}

static void start(int id)
{
    pthread_create(&conns[id - 1].worker, NULL, work, &conns[id - 1]);
}

int ConnectDDS(int32_t addr, int32_t port, int32_t timeoutMs, const SerialConfig *cfg, int32_t protocol,
               const PasswordParams *pw)
{
    int id;
    if (addr != 0) {
        char ip[INET_ADDRSTRLEN];
        struct in_addr in = { (uint32_t)addr };
        inet_ntop(AF_INET, &in, ip, sizeof ip);
        dbg(1, "connect TCP %s:%d protocol %d", ip, port, (int16_t)protocol);
        id = open_(modbus_new_tcp(ip, port), 0, timeoutMs, pw);
    } else {
        char name[32];
        const char *dev;
        snprintf(name, sizeof name, "MODBUSM_COM%d", port);
        dev = getenv(name);
        dbg(1, "connect COM%d (%s) protocol %d", port, dev ? dev : "not set", (int16_t)protocol);
        if (dev == NULL || cfg == NULL || strlen(dev) >= sizeof conns[0].dev)
            return -1;
        id = open_(newRtu(dev, cfg), 0, timeoutMs, pw);
        if (id > 0) {
            conns[id - 1].rtu = 1;
            conns[id - 1].cfg = *cfg;
            strcpy(conns[id - 1].dev, dev);
        }
    }
    if (id > 0)
        start(id);
    dbg(1, "connection id %d", id);
    return id;
}

int16_t CloseConnection(int id)
{
    Conn *c = get(id);
    if (c == NULL)
        return -1;
    pthread_mutex_lock(&c->mu);
    c->stop = 1;
    pthread_cond_signal(&c->cv);
    pthread_mutex_unlock(&c->mu);
    if (pthread_equal(c->worker, pthread_self()))
        pthread_detach(c->worker);
    else
        pthread_join(c->worker, NULL);
    setCallState(id, "DISCONNECTED", NULL);
    modbus_close(c->ctx);
    modbus_free(c->ctx);
    pthread_mutex_lock(&connsMu);
    c->used = 0;
    pthread_mutex_unlock(&connsMu);
    dbg(1, "connection %d closed", id);
    return 0;
}

static int request(int id, const ModbusMsg *msg, const int16_t *data)
{
    Conn *c = get(id);
    if (c == NULL || msg == NULL)
        return LINK_FAILED; /* not sent: no link (the control takes -1 for "nothing sent") */
    pthread_mutex_lock(&c->mu);
    c->qCount = 0; /* answers not read by now are stale */
    memset(&c->job, 0, sizeof c->job);
    c->job.msg = *msg;
    for (int i = 0; data && i < msg->Length && i < MODBUS_MAX_READ_REGISTERS; i++)
        c->job.data[i] = (uint16_t)data[i];
    c->jobTimeoutMs = c->timeoutMs;
    c->hasJob = 1;
    pthread_cond_signal(&c->cv);
    pthread_mutex_unlock(&c->mu);
    return 0;
}

int PollMODBUS(int id, const ModbusMsg *msg)
{
    return request(id, msg, NULL);
}

int WriteMODBUS(int id, const ModbusMsg *msg, const int16_t *data)
{
    return request(id, msg, data);
}

/* The oldest answer: msg filled, *maxSize words at most into data (*maxSize becomes the count).
   Returns its result, or -1 when none is waiting. */
int MODBUSResponse(int id, ModbusMsg *msg, int16_t *data, int16_t *maxSize)
{
    Conn *c = get(id);
    Answer *a;
    int n, result;
    if (c == NULL)
        return -1;
    pthread_mutex_lock(&c->mu);
    if (c->qCount == 0) {
        pthread_mutex_unlock(&c->mu);
        return -1;
    }
    a = &c->q[c->qHead];
    c->qHead = (c->qHead + 1) % MAXQ;
    c->qCount--;
    *msg = a->msg;
    msg->BaudRate = 0;
    n = a->count < *maxSize ? a->count : *maxSize;
    for (int i = 0; i < n; i++)
        data[i] = (int16_t)a->data[i];
    *maxSize = (int16_t)(n < 0 ? 0 : n);
    result = a->result;
    pthread_mutex_unlock(&c->mu);
    return result;
}

void SetCallback(int id, void (*cb)(void))
{
    Conn *c = get(id);
    if (c) {
        pthread_mutex_lock(&c->mu);
        c->callback = cb;
        pthread_mutex_unlock(&c->mu);
    }
}

static int eventMode(int id, int on)
{
    Conn *c = get(id);
    if (c == NULL)
        return -1;
    pthread_mutex_lock(&c->mu);
    c->eventMode = on;
    c->evLen = 0;
    pthread_cond_signal(&c->cv);
    pthread_mutex_unlock(&c->mu);
    dbg(1, "connection %d event mode %s", id, on ? "on" : "off");
    return 0;
}

int StartEventMode(int id)
{
    return eventMode(id, 1);
}

int StopEventMode(int id)
{
    return eventMode(id, 0);
}

int setTimeout(int id, int timeoutMs)
{
    Conn *c = get(id);
    if (c == NULL)
        return -1;
    pthread_mutex_lock(&c->mu);
    c->timeoutMs = timeoutMs;
    pthread_mutex_unlock(&c->mu);
    return 0;
}

/* New settings for a serial link: the port is reopened with them. On a TCP link they are for
   the serial side of the module behind it: only written to the debug output here. */
int16_t setSerialCfg(int id, const SerialConfig *cfg)
{
    Conn *c = get(id);
    modbus_t *ctx;
    int rc = -1;
    if (c == NULL || cfg == NULL)
        return -1;
    if (!c->rtu) {
        dbg(1, "connection %d module serial %d baud, parity %d, %d data bits, stop bits %d", id, cfg->dwBaudRate,
            cfg->bParity, cfg->bDataBits, cfg->bStopBits);
        return 0;
    }
    pthread_mutex_lock(&c->io);
    modbus_close(c->ctx);
    if ((ctx = newRtu(c->dev, cfg)) != NULL) {
        modbus_free(c->ctx);
        c->ctx = ctx;
        c->cfg = *cfg;
    }
    modbus_set_debug(c->ctx, debugLevel >= 3);
    rc = modbus_connect(c->ctx) == 0 ? 0 : -1;
    pthread_mutex_unlock(&c->io);
    dbg(1, "connection %d serial %d baud, parity %d, %d data bits, stop bits %d: %d", id, cfg->dwBaudRate,
        cfg->bParity, cfg->bDataBits, cfg->bStopBits, rc);
    return (int16_t)rc;
}

/* The network password this connection's controllers are set to (Activated: in use). */
int setPassword(int id, const PasswordParams *pw)
{
    Conn *c = get(id);
    if (c == NULL || pw == NULL)
        return -1;
    pthread_mutex_lock(&c->mu);
    c->password = *pw;
    pthread_mutex_unlock(&c->mu);
    dbg(1, "connection %d password %02X%02X%02X%02X %s", id, pw->Byte1, pw->Byte2, pw->Byte3, pw->Byte4,
        pw->Activated ? "activated" : "not activated");
    return 0;
}

void setDebugLevel(int level)
{
    debugLevel = level;
    pthread_mutex_lock(&connsMu);
    for (int i = 0; i < MAXCONN; i++)
        if (conns[i].used)
            modbus_set_debug(conns[i].ctx, level >= 3);
    pthread_mutex_unlock(&connsMu);
    dbg(1, "debug level %d", level);
}

int Get_Modbus_DLL_Revision(void)
{
    return 1;
}

/* Modem line devices: MODBUSM_LINE<n> = "<name>=<host>:<port>". */
static int line(int n, char *name, size_t nameLen, char *host, size_t hostLen, int *port)
{
    char var[32], *eq, *colon;
    const char *v;
    snprintf(var, sizeof var, "MODBUSM_LINE%d", n);
    if (n < 0 || (v = getenv(var)) == NULL || (eq = strchr(v, '=')) == NULL || (colon = strrchr(eq, ':')) == NULL)
        return 0;
    snprintf(name, nameLen, "%.*s", (int)(eq - v), v);
    snprintf(host, hostLen, "%.*s", (int)(colon - eq - 1), eq + 1);
    *port = atoi(colon + 1);
    return 1;
}

int NumberOfLineDevices(void)
{
    char name[128], host[64];
    int n = 0, port;
    while (line(n, name, sizeof name, host, sizeof host, &port))
        n++;
    return n;
}

/* The name of line device id into buf (at most buflen - 1 characters); its length, or -1. */
int GetLineDeviceName(int16_t id, char *buf, int buflen)
{
    char name[128], host[64];
    int port;
    if (!line(id, name, sizeof name, host, sizeof host, &port) || buf == NULL || buflen < 1)
        return -1;
    strncpy(buf, name, buflen - 1); /* the rest of the buffer is zeroed */
    buf[buflen - 1] = 0;
    return (int)strlen(buf);
}

/* Dial on line device dev: the call is set up by the connection's worker; GetCallState follows it
   (DIALING <number>, CONNECTED, DISCONNECTED). Returns the connection id, or -1. */
int DialCall(int dev, const DialParams *p)
{
    char name[128], host[64], number[51];
    int port, id;
    if (p == NULL || !line(dev, name, sizeof name, host, sizeof host, &port))
        return -1;
    snprintf(number, sizeof number, "%.*s", (int)strnlen(p->PhoneNumber, 50), p->PhoneNumber);
    dbg(1, "line %s dials %s through %s:%d", name, number, host, port);
    id = open_(modbus_new_tcp(host, port), 1, p->Timeout, NULL);
    if (id > 0) {
        pthread_mutex_lock(&connsMu);
        callId = id;
        pthread_mutex_unlock(&connsMu);
        setCallState(id, "DIALING", number);
        start(id);
    }
    return id;
}

void GetCallState(char *buf, int buflen)
{
    if (buf == NULL || buflen < 1)
        return;
    pthread_mutex_lock(&connsMu);
    strncpy(buf, callState, buflen - 1);
    buf[buflen - 1] = 0;
    pthread_mutex_unlock(&connsMu);
}

void AbortTheCall(int id)
{
    CloseConnection(id);
}
