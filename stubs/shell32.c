/* Stand-in for the Windows DLL shell32.dll, built into libshell32.so so that the Declare of
   Main.vb finds it under Mono. It holds only IsUserAnAdmin: here a user has administrator
   rights when the process runs with root rights (effective user id 0). */
#include <unistd.h>

int IsUserAnAdmin(void)
{
    return geteuid() == 0;
}
