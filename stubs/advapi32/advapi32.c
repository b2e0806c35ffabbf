/*
 * Stand-in for advapi32.dll's SetServiceStatus, a Windows DLL that Linux does not have.
 * Built with gcc into libadvapi32.so, which Mono loads for the service's
 * Declare ... Lib "advapi32.dll". It writes the state it is given to standard error
 * and returns TRUE; no Service Control Manager is told anything.
 */
#include <stdint.h>
#include <stdio.h>

/* The layout in which Service1.ServiceStatus is marshalled: Long fields are 64 bits,
   the ServiceState enum is 32 bits. */
struct ServiceStatus {
    int64_t dwServiceType;
    int32_t dwCurrentState;
    int64_t dwControlsAccepted;
    int64_t dwWin32ExitCode;
    int64_t dwServiceSpecificExitCode;
    int64_t dwCheckPoint;
    int64_t dwWaitHint;
};

int SetServiceStatus(void *handle, struct ServiceStatus *status)
{
    (void)handle;
    fprintf(stderr, "SetServiceStatus: dwCurrentState=%d\n", status->dwCurrentState);
    fflush(stderr);
    return 1;
}
