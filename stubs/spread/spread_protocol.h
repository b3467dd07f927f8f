/*
 * The framing that the Spread stand-ins (libtspd.c, the client library, and spread.c, the
 * daemon) speak between them over TCP: a header {int32 type, int32 length}, then the body.
 */
#include <stdint.h>

#define MAX_PRIVATE_NAME 10
#define MAX_GROUP_NAME 32
#define ACCEPT_SESSION 1

enum { T_CONNECT = 1, T_JOIN, T_LEAVE, T_MCAST, T_MSG, T_ACCEPT };
struct frame { int32_t type, len; };
/* body head of T_MCAST (client to daemon) and T_MSG (daemon to members), then the data */
struct mhead { int32_t service_type; int16_t mess_type, pad; char group[MAX_GROUP_NAME], sender[MAX_GROUP_NAME]; };
