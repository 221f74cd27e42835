/* Stand-in for MivolixFpMate.exe, the program that ZalvaTix supervises:
   it does nothing but run until it is ended. */
#include <unistd.h>

int main(void)
{
    for (;;)
        pause();
}
