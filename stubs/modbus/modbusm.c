/*
 * Stands in for modbusm.dll, the native Modbus library that evraTor calls through clsModBusDll.
 * Built as libmodbusm.so; evraTor's App.config maps each decorated entry (_PollMODBUS@8, ...)
 * to the undecorated name exported here.
 *
 * Real Modbus RTU frames (slave, function, address, count/data, CRC16) go over a TCP connection
 * to the net's host:port, or over a serial device for a COM net: COM n is /dev/ttyS(n-1), or the
 * path in the environment variable MODBUSM_COM with "%d" replaced by n (e.g. /tmp/evra/com%d).
 * ModbusMsg.Address is the 1-based register number; the frame carries Address-1.
 * One request is outstanding per connection. Every request accepted (return 0) gets exactly one
 * callback, from the connection's reader thread: on the answer, on a Modbus exception, or on
 * timeout (MBUS_TIMEOUT); a broadcast (SlaveId 0) calls back with 0 without waiting. Inside the
 * callback MODBUSResponse gives the result and the answer. In event mode, frames the controller
 * sends by itself (function 0x56, "slave 56 bytecount words crc") are delivered through the
 * callback with data[0] = 0x56, data[1] = slave-1, then the event words.
 * Result codes are those of clsGlobal.ModBusCommResult; a failed connect returns the code negated
 * (a connection id is always > 0).
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <sys/socket.h>

enum {
	MBUS_INVALIDCALL = -1, MBUS_INVALIDH = 256, MBUS_INPROGRESS = 257, MBUS_INVALIDADDR = 258, MBUS_INVALIDLEN = 260,
	MBUS_INVALIDCMD = 261, MBUS_TIMEOUT = 263, MBUS_CHECKSUM = 265, MBUS_NOTCONNECTED = 266,
	MBUS_INVALRSP = 267, MBUS_WRITEFAIL = 268, MBUS_SVRNOTCONN = 269, MBUS_INVCTRADDR = 273,
	MBUS_INVRESPCODE = 274
};

#pragma pack(push, 1)
typedef struct { uint8_t SlaveId; uint8_t CmdId; int16_t Address; int16_t Length; int32_t BaudRate; } ModbusMsg;
#pragma pack(pop)
typedef struct { uint8_t Byte1, Byte2, Byte3, Byte4; int32_t Activated; } PasswordParams;
typedef struct {
	int32_t dwBaudRate; uint8_t bParity; uint8_t bStopBits; uint8_t bDataBits;
	int16_t handshake_RTS; int16_t handshake_DTR; int32_t RTS_Delay;
} SerialConfig;
typedef void (*callback_t)(void);

#define MAXCONN 64
#define MAXWORDS 256
#define BUFSIZE 1024

typedef struct {
	int fd, serial, broken, stop, detached, evmode;
	int timeout;                    /* ms, per connection */
	short protocol;
	PasswordParams password;
	callback_t cb;
	pthread_t thread;
	/* the request outstanding */
	int pending, bcast;
	ModbusMsg req;
	long long deadline;
	/* bytes received, not yet a frame */
	uint8_t buf[BUFSIZE];
	int len;
	long long lastrx;
	/* the last response, read by MODBUSResponse */
	int result;
	ModbusMsg rmsg;
	uint16_t words[MAXWORDS];
	int nwords;
} Conn;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Conn *conns[MAXCONN + 1];
static int shortTimeout = 350, openTimeout = 500, cleanBuff, saveTrnInverseCode, debugLevel;

static long long now_ms(void)
{
	struct timespec ts;
	clock_gettime(CLOCK_MONOTONIC, &ts);
	return (long long)ts.tv_sec * 1000 + ts.tv_nsec / 1000000;
}

static uint16_t crc16(const uint8_t *p, int n)
{
	uint16_t crc = 0xFFFF;
	for (int i = 0; i < n; i++) {
		crc ^= p[i];
		for (int b = 0; b < 8; b++)
			crc = (crc & 1) ? (crc >> 1) ^ 0xA001 : crc >> 1;
	}
	return crc;
}

static void dump(const char *what, int id, const uint8_t *p, int n)
{
	if (debugLevel <= 0) return;
	fprintf(stderr, "modbusm %s id=%d:", what, id);
	for (int i = 0; i < n; i++) fprintf(stderr, " %02X", p[i]);
	fprintf(stderr, "\n");
}

/* a connection being closed takes no more calls, but its last callback may still read its response */
static Conn *any(int id)
{
	return (id > 0 && id <= MAXCONN) ? conns[id] : NULL;
}

static Conn *get(int id)
{
	Conn *c = any(id);
	return c && !c->stop ? c : NULL;
}

static int idOf(Conn *c)
{
	for (int i = 1; i <= MAXCONN; i++) if (conns[i] == c) return i;
	return 0;
}

/* Ends the outstanding request with a result and no data. */
static void finish(Conn *c, int result)
{
	c->pending = 0;
	c->result = result;
	c->rmsg = c->req;
	c->nwords = 0;
}

/* Length of the frame at the head of the buffer: 0 = need more bytes, -1 = not a frame. */
static int frameLen(const uint8_t *b, int n)
{
	if (n < 2) return 0;
	if (b[1] & 0x80) return 5;
	if (b[1] == 3 || b[1] == 4 || b[1] == 0x56) return n < 3 ? 0 : 5 + b[2];
	if (b[1] == 6 || b[1] == 16) return 8;
	return -1;
}

static int exceptionResult(int code)
{
	switch (code) {
	case 1: return MBUS_INVALIDCMD;
	case 2: return MBUS_INVALIDADDR;
	case 3: return MBUS_INVALIDLEN;
	default: return MBUS_INVRESPCODE;
	}
}

/* Takes one frame off the buffer. Returns 1 when a response is ready for the callback. */
static int takeFrame(Conn *c, int fl)
{
	uint8_t f[BUFSIZE];
	memcpy(f, c->buf, fl);
	memmove(c->buf, c->buf + fl, c->len - fl);
	c->len -= fl;
	dump("RX", idOf(c), f, fl);
	int crcOk = crc16(f, fl - 2) == (f[fl - 2] | f[fl - 1] << 8);
	if (f[1] == 0x56) {                     /* unsolicited event */
		if (!c->evmode || !crcOk) return 0;
		c->result = 0;
		memset(&c->rmsg, 0, sizeof c->rmsg);
		c->rmsg.SlaveId = f[0];
		c->rmsg.CmdId = 0x56;
		c->words[0] = 0x56;
		c->words[1] = (uint16_t)(f[0] - 1);
		c->nwords = 2;
		for (int i = 0; i + 1 < f[2] && c->nwords < MAXWORDS; i += 2)
			c->words[c->nwords++] = f[3 + i] << 8 | f[4 + i];
		return 1;
	}
	if (!c->pending || c->bcast) return 0;  /* stale answer */
	if (!crcOk) { finish(c, MBUS_CHECKSUM); return 1; }
	if (f[0] != c->req.SlaveId) { finish(c, MBUS_INVCTRADDR); return 1; }
	if ((f[1] & 0x7F) != c->req.CmdId) { finish(c, MBUS_INVALRSP); return 1; }
	if (f[1] & 0x80) { finish(c, exceptionResult(f[2])); return 1; }
	if (f[1] == 16) {
		int addr = f[2] << 8 | f[3];
		finish(c, addr == (uint16_t)(c->req.Address - 1) ? 0 : MBUS_INVALRSP);
		return 1;
	}
	if (f[2] & 1) { finish(c, MBUS_INVALIDLEN); return 1; }
	finish(c, 0);
	for (int i = 0; i < f[2] && c->nwords < MAXWORDS; i += 2)
		c->words[c->nwords++] = f[3 + i] << 8 | f[4 + i];
	return 1;
}

/* Looks at the buffer, the link and the clock. Returns 1 when a response is ready. */
static int step(Conn *c)
{
	long long t = now_ms();
	while (c->len > 0) {
		int fl = frameLen(c->buf, c->len);
		if (fl > 0 && fl <= c->len) return takeFrame(c, fl) || step(c);
		if (fl < 0) {
			dump("RX junk", idOf(c), c->buf, c->len);
			c->len = 0;
			if (c->pending && !c->bcast) { finish(c, MBUS_INVALRSP); return 1; }
		} else if (t - c->lastrx > shortTimeout) {
			dump("RX short", idOf(c), c->buf, c->len);
			c->len = 0;
			if (c->pending && !c->bcast) { finish(c, MBUS_INVALIDLEN); return 1; }
		}
		break;
	}
	if (!c->pending) return 0;
	if (c->bcast) { finish(c, 0); return 1; }
	if (c->broken) { finish(c, MBUS_NOTCONNECTED); return 1; }
	if (t >= c->deadline) { finish(c, MBUS_TIMEOUT); return 1; }
	return 0;
}

static void *reader(void *arg)
{
	Conn *c = arg;
	while (!c->stop) {
		struct pollfd p = { c->fd, POLLIN, 0 };
		int r = c->broken ? (usleep(10000), 0) : poll(&p, 1, 10);
		pthread_mutex_lock(&lock);
		if (r > 0 && !c->stop) {
			int n = read(c->fd, c->buf + c->len, BUFSIZE - c->len);
			if (n > 0) { c->len += n; c->lastrx = now_ms(); }
			else if (n == 0 || (errno != EAGAIN && errno != EINTR)) c->broken = 1;
		}
		for (;;) {
			int ready = !c->stop && step(c);
			callback_t cb = c->cb;
			pthread_mutex_unlock(&lock);
			if (!ready) break;
			if (cb) cb();
			pthread_mutex_lock(&lock);
		}
	}
	close(c->fd);
	pthread_mutex_lock(&lock);
	int detached = c->detached;
	pthread_mutex_unlock(&lock);
	if (detached) free(c);
	return NULL;
}

static speed_t speedOf(int baud)
{
	switch (baud) {
	case 1200: return B1200; case 2400: return B2400; case 4800: return B4800;
	case 9600: return B9600; case 19200: return B19200; case 57600: return B57600;
	case 115200: return B115200; default: return B38400;
	}
}

static int applySerial(int fd, const SerialConfig *cfg)
{
	struct termios t;
	if (tcgetattr(fd, &t) != 0) return -1;
	cfmakeraw(&t);
	t.c_cflag |= CLOCAL | CREAD;
	t.c_cflag &= ~(CSIZE | PARENB | PARODD | CSTOPB);
	int bits = cfg ? cfg->bDataBits : 8;
	t.c_cflag |= bits == 5 ? CS5 : bits == 6 ? CS6 : bits == 7 ? CS7 : CS8;
	if (cfg && cfg->bParity == 1) t.c_cflag |= PARENB | PARODD;
	if (cfg && cfg->bParity == 2) t.c_cflag |= PARENB;
	if (cfg && cfg->bStopBits == 2) t.c_cflag |= CSTOPB;
	speed_t sp = speedOf(cfg ? cfg->dwBaudRate : 38400);
	cfsetispeed(&t, sp);
	cfsetospeed(&t, sp);
	return tcsetattr(fd, TCSANOW, &t);
}

static int openSerial(int com, const SerialConfig *cfg)
{
	char path[512];
	const char *pat = getenv("MODBUSM_COM");
	const char *pct = pat ? strstr(pat, "%d") : NULL;
	if (!pat) snprintf(path, sizeof path, "/dev/ttyS%d", com - 1);
	else if (!pct) snprintf(path, sizeof path, "%s", pat);
	else snprintf(path, sizeof path, "%.*s%d%s", (int)(pct - pat), pat, com, pct + 2);
	int fd = open(path, O_RDWR | O_NOCTTY | O_NONBLOCK);
	if (fd < 0) return -1;
	applySerial(fd, cfg);
	return fd;
}

static int openTcp(int ipaddr, int port)
{
	struct sockaddr_in a;
	memset(&a, 0, sizeof a);
	a.sin_family = AF_INET;
	a.sin_port = htons((uint16_t)port);
	a.sin_addr.s_addr = (uint32_t)ipaddr;   /* the caller packs the address bytes in network order */
	int fd = socket(AF_INET, SOCK_STREAM, 0);
	if (fd < 0) return -1;
	fcntl(fd, F_SETFL, O_NONBLOCK);
	if (connect(fd, (struct sockaddr *)&a, sizeof a) != 0) {
		struct pollfd p = { fd, POLLOUT, 0 };
		int err = 0;
		socklen_t el = sizeof err;
		if (errno != EINPROGRESS || poll(&p, 1, openTimeout) != 1
		    || getsockopt(fd, SOL_SOCKET, SO_ERROR, &err, &el) != 0 || err != 0) {
			close(fd);
			return -1;
		}
	}
	int one = 1;
	setsockopt(fd, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
	return fd;
}

int ConnectWELDAVIK(int SvrIPaddr, int PortNo, int Timeout, SerialConfig *pCfg, short Protocol, PasswordParams *Password)
{
	int serial = SvrIPaddr == 0;
	int fd = serial ? openSerial(PortNo, pCfg) : openTcp(SvrIPaddr, PortNo);
	if (fd < 0) return -(serial ? MBUS_NOTCONNECTED : MBUS_SVRNOTCONN);
	Conn *c = calloc(1, sizeof *c);
	c->fd = fd;
	c->serial = serial;
	c->timeout = Timeout > 0 ? Timeout : 1000;
	c->protocol = Protocol;
	if (Password) c->password = *Password;
	pthread_mutex_lock(&lock);
	int id = 1;
	while (id <= MAXCONN && conns[id]) id++;
	if (id > MAXCONN || pthread_create(&c->thread, NULL, reader, c) != 0) {
		pthread_mutex_unlock(&lock);
		close(fd);
		free(c);
		return -MBUS_INVALIDH;
	}
	conns[id] = c;
	pthread_mutex_unlock(&lock);
	return id;
}

short CloseConnection(int IdConnect)
{
	pthread_mutex_lock(&lock);
	Conn *c = get(IdConnect);
	if (!c) { pthread_mutex_unlock(&lock); return MBUS_INVALIDH; }
	c->stop = 1;
	pthread_t th = c->thread;
	if (pthread_equal(th, pthread_self())) {
		/* closed inside its own callback: the reader frees the connection when the callback returns */
		conns[IdConnect] = NULL;
		c->detached = 1;
		pthread_mutex_unlock(&lock);
		pthread_detach(th);
		return 0;
	}
	pthread_mutex_unlock(&lock);
	/* a callback under way ends with its response still readable; none comes after this */
	pthread_join(th, NULL);
	pthread_mutex_lock(&lock);
	conns[IdConnect] = NULL;
	pthread_mutex_unlock(&lock);
	free(c);
	return 0;
}

int setTimeout(int IdConnect, int Timeout)
{
	pthread_mutex_lock(&lock);
	Conn *c = get(IdConnect);
	if (c) c->timeout = Timeout > 0 ? Timeout : 1000;
	pthread_mutex_unlock(&lock);
	return c ? 0 : MBUS_INVALIDH;
}

int setShortTimeout(int Timeout) { shortTimeout = Timeout; return 0; }
int setOpenConnectionTimeout(int Timeout) { openTimeout = Timeout; return 0; }
int setCleanBuffBeforeWriting(int Value) { cleanBuff = Value; return 0; }
int setDoSaveTrnInverseCode(int Value) { saveTrnInverseCode = Value; return 0; }
void setDebugLevel(int Level) { debugLevel = Level; }

short setSerialCfg(int IdConnect, SerialConfig *pCfg)
{
	pthread_mutex_lock(&lock);
	Conn *c = get(IdConnect);
	int res = !c ? MBUS_INVALIDH : (c->serial && pCfg && applySerial(c->fd, pCfg) != 0) ? MBUS_INVALIDCALL : 0;
	pthread_mutex_unlock(&lock);
	return (short)res;
}

void SetCallback(int IdConnect, callback_t p)
{
	pthread_mutex_lock(&lock);
	Conn *c = get(IdConnect);
	if (c) c->cb = p;
	pthread_mutex_unlock(&lock);
}

static int sendRequest(int IdConnect, ModbusMsg *pMsg, const int16_t *data)
{
	uint8_t f[300];
	int n = 0, count = pMsg->Length, reg = (uint16_t)(pMsg->Address - 1);
	if (pMsg->CmdId == 4 && (pMsg->SlaveId == 0 || count < 1 || count > 125))
		return pMsg->SlaveId == 0 ? MBUS_INVALIDADDR : MBUS_INVALIDLEN;
	if (pMsg->CmdId == 16 && (count < 1 || count > 123)) return MBUS_INVALIDLEN;
	f[n++] = pMsg->SlaveId;
	f[n++] = pMsg->CmdId;
	f[n++] = reg >> 8; f[n++] = reg & 0xFF;
	f[n++] = count >> 8; f[n++] = count & 0xFF;
	if (data) {
		f[n++] = (uint8_t)(count * 2);
		for (int i = 0; i < count; i++) { f[n++] = (uint16_t)data[i] >> 8; f[n++] = data[i] & 0xFF; }
	}
	uint16_t crc = crc16(f, n);
	f[n++] = crc & 0xFF; f[n++] = crc >> 8;

	pthread_mutex_lock(&lock);
	Conn *c = get(IdConnect);
	int res = !c ? MBUS_INVALIDH : c->broken ? MBUS_NOTCONNECTED : c->pending ? MBUS_INPROGRESS : 0;
	if (res == 0) {
		if (cleanBuff) {
			uint8_t junk[256];
			c->len = 0;
			while (read(c->fd, junk, sizeof junk) > 0) {}
		}
		dump("TX", IdConnect, f, n);
		int w = c->serial ? write(c->fd, f, n) : send(c->fd, f, n, MSG_NOSIGNAL);
		if (w != n) {
			res = MBUS_WRITEFAIL;
		} else {
			c->pending = 1;
			c->bcast = pMsg->SlaveId == 0;
			c->req = *pMsg;
			c->deadline = now_ms() + c->timeout;
		}
	}
	pthread_mutex_unlock(&lock);
	return res;
}

int PollMODBUS(int IdConnect, ModbusMsg *pMsg)
{
	if (!pMsg || pMsg->CmdId != 4) return MBUS_INVALIDCMD;
	return sendRequest(IdConnect, pMsg, NULL);
}

int WriteMODBUS(int IdConnect, ModbusMsg *pMsg, int16_t *DataArray)
{
	if (!pMsg || !DataArray || pMsg->CmdId != 16) return MBUS_INVALIDCMD;
	return sendRequest(IdConnect, pMsg, DataArray);
}

/* Called inside the callback: pMsg->Length is the capacity of DataArray; the count is written to *MaxArraySize. */
int MODBUSResponse(int IdConnect, ModbusMsg *pMsg, uint16_t *DataArray, short *MaxArraySize)
{
	pthread_mutex_lock(&lock);
	Conn *c = any(IdConnect);
	int res = MBUS_INVALIDH;
	if (c) {
		res = c->result;
		int n = c->nwords < pMsg->Length ? c->nwords : pMsg->Length;
		if (n < 0) n = 0;
		pMsg->SlaveId = c->rmsg.SlaveId;
		pMsg->CmdId = c->rmsg.CmdId;
		pMsg->Address = c->rmsg.Address;
		memcpy(DataArray, c->words, n * sizeof(uint16_t));
		*MaxArraySize = (short)n;
	}
	pthread_mutex_unlock(&lock);
	return res;
}

int StartEventMode(int IdConnect)
{
	pthread_mutex_lock(&lock);
	Conn *c = get(IdConnect);
	if (c) c->evmode = 1;
	pthread_mutex_unlock(&lock);
	return c ? 0 : MBUS_INVALIDH;
}

int StopEventMode(int IdConnect)
{
	pthread_mutex_lock(&lock);
	Conn *c = get(IdConnect);
	if (c) c->evmode = 0;
	pthread_mutex_unlock(&lock);
	return c ? 0 : MBUS_INVALIDH;
}
