/* Stand-in for the native lip-sync library waw2lipsyncdemo.dll (Windows only).
 * waw2lipsync(wav) writes the phoneme timings of wav beside it, same name with .txt, by running the
 * phonemes stand-in (c:\Phonemes\phonemes.exe on PATH), and returns that file's path, malloc'd. */
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

char *waw2lipsync(const char *wav)
{
    char *txt = malloc(strlen(wav) + 5);
    strcpy(txt, wav);
    char *dot = strrchr(txt, '.');
    strcpy(dot ? dot : txt + strlen(txt), ".txt");
    pid_t child = fork();
    if (child == 0) {
        execlp("c:\\Phonemes\\phonemes.exe", "phonemes", "-q", wav, "-o", txt, (char *)NULL);
        _exit(127);
    }
    waitpid(child, NULL, 0);
    return txt;
}
