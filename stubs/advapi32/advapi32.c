/*
 * Stand-in for advapi32.dll's SetServiceStatus, a Windows DLL that Linux does not have.
 * Built with gcc into libadvapi32.so, which Mono loads for the service's
 * Declare ... Lib "advapi32.dll". It writes the state it is given to standard error
 * and returns TRUE; no Service Control Manager is told anything.
 */
#include <stdint.h>
#include <stdio.h>

/* Win32's SERVICE_STATUS: seven DWORDs, 32 bits each. */
struct ServiceStatus {
    uint32_t dwServiceType;
    uint32_t dwCurrentState;
    uint32_t dwControlsAccepted;
    uint32_t dwWin32ExitCode;
    uint32_t dwServiceSpecificExitCode;
    uint32_t dwCheckPoint;
    uint32_t dwWaitHint;
};

int SetServiceStatus(void *handle, struct ServiceStatus *status)
{
    (void)handle;
    fprintf(stderr, "SetServiceStatus: dwCurrentState=%u\n", status->dwCurrentState);
    fflush(stderr);
    return 1;
}
