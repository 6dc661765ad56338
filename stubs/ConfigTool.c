/* Stand-in for the launched tool ConfigTool.exe: native, so that its process is named ConfigTool
   as on Windows (a managed .exe shows as mono-sgen under Mono); it stays running until it is ended. */
#include <unistd.h>

int main(void)
{
    for (;;)
        pause();
}
