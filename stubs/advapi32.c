/* Stand-in for Windows' advapi32.dll on hosts without it: SetServiceStatus, which the service
   calls to report its state to the Service Control Manager, only answers TRUE. */
int SetServiceStatus(void *handle, void *serviceStatus)
{
    return 1;
}
