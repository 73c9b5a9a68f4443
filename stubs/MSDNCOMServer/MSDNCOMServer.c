/* Stand-in for MSDNCOMServer.dll, the COM server's native library, which can't be had here.
   MyNonCOMMethod calls ManagedMethod back through the interface pointer that the runtime hands it. */
#include <stdio.h>

typedef struct IReversePInvoke IReversePInvoke;

struct IReversePInvoke {
    struct {
        void *QueryInterface, *AddRef, *Release;
        int (*ManagedMethod)(IReversePInvoke *self, int *nVal);
    } *vtable;
};

int MyNonCOMMethod(IReversePInvoke *ptr)
{
    int nVal = 10;
    int hr = ptr->vtable->ManagedMethod(ptr, &nVal);
    printf("MyNonCOMMethod: read back %d\n", nVal);
    fflush(stdout);
    return hr == 0;
}
