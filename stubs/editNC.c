/* Stand-in for the editNC editor, the host program that starts BackplotX. The build puts it
   beside BackplotX.exe as editNC11.exe, editNC12.exe and editNC13.exe; it is native because Mono
   names every other managed process mono-sgen. With no argument it runs until it is ended, as
   the open editor does. With a file argument it prints the path (backslashes read as slashes)
   and the file's text, as the editor would open it. */
#include <stdio.h>
#include <unistd.h>

int main(int argc, char **argv)
{
    if (argc < 2)
        for (;;)
            pause();
    for (char *c = argv[1]; *c; c++)
        if (*c == '\\')
            *c = '/';
    printf("%s\n", argv[1]);
    FILE *file = fopen(argv[1], "r");
    if (!file) {
        perror(argv[1]);
        return 1;
    }
    int ch;
    while ((ch = getc(file)) != EOF)
        putchar(ch);
    fclose(file);
    return 0;
}
