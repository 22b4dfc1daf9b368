/*
 * Stand-in for the five Windows kernel32 console functions that sdlint imports, for machines
 * without Windows. Mono loads it as libkernel32.so through the dllmap in sdlint's App.config.
 * Handles are file descriptors plus one; colours become ANSI sequences on a terminal.
 */
#define _GNU_SOURCE
#include <fcntl.h>
#include <limits.h>
#include <locale.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <unistd.h>
#include <wchar.h>
#include <wctype.h>

typedef struct { short X, Y; } COORD;
typedef struct { short Left, Top, Right, Bottom; } SMALL_RECT;
typedef struct {
	COORD Size;
	COORD CursorPosition;
	unsigned short Attributes;
	SMALL_RECT Window;
	COORD MaximumWindowSize;
} CONSOLE_SCREEN_BUFFER_INFO;

#define CT_CTYPE1 1
#define C1_PUNCT 0x10

static unsigned short attributes = 0x7; /* white, as a console starts */

static int fd_of(void *handle) { return (int)(intptr_t)handle - 1; }

void *GetConsoleWindow(void)
{
	return fcntl(STDOUT_FILENO, F_GETFD) != -1 ? (void *)1 : NULL;
}

void *GetStdHandle(int which)
{
	/* -10, -11 and -12 are standard input, output and error: descriptors 0, 1 and 2 */
	return which <= -10 && which >= -12 ? (void *)(intptr_t)(-10 - which + 1) : (void *)-1;
}

int GetConsoleScreenBufferInfo(void *handle, CONSOLE_SCREEN_BUFFER_INFO *info)
{
	struct winsize ws;
	int columns = 80, rows = 25;
	if (isatty(fd_of(handle)) && ioctl(fd_of(handle), TIOCGWINSZ, &ws) == 0 && ws.ws_col > 0) {
		columns = ws.ws_col;
		rows = ws.ws_row;
	} else {
		const char *c = getenv("COLUMNS"), *l = getenv("LINES");
		if (c && atoi(c) > 0) columns = atoi(c);
		if (l && atoi(l) > 0) rows = atoi(l);
	}
	memset(info, 0, sizeof *info);
	info->Size.X = info->MaximumWindowSize.X = (short)columns;
	info->Size.Y = info->MaximumWindowSize.Y = (short)rows;
	info->Window.Right = (short)(columns - 1);
	info->Window.Bottom = (short)(rows - 1);
	info->Attributes = attributes;
	return 1;
}

int SetConsoleTextAttribute(void *handle, unsigned short attr)
{
	/* Windows orders the colour bits blue, green, red; ANSI orders them red, green, blue */
	static const int ansi[8] = { 0, 4, 2, 6, 1, 5, 3, 7 };
	char seq[32];
	int n;
	attributes = attr;
	if (!isatty(fd_of(handle)))
		return 1;
	n = snprintf(seq, sizeof seq, "\033[0;%d", (attr & 0x8 ? 90 : 30) + ansi[attr & 0x7]);
	if (attr & 0xF0)
		n += snprintf(seq + n, sizeof seq - n, ";%d", (attr & 0x80 ? 100 : 40) + ansi[(attr >> 4) & 0x7]);
	if (attr & 0x8000)
		n += snprintf(seq + n, sizeof seq - n, ";4");
	n += snprintf(seq + n, sizeof seq - n, "m");
	return write(fd_of(handle), seq, n) == n;
}

int GetStringTypeEx(int lcid, int infoType, const char *text, int count, unsigned short *types)
{
	/* text arrives as UTF-8; a UTF-8 locale is used on this thread only, then put back */
	static locale_t utf8;
	locale_t previous;
	mbstate_t state;
	wchar_t ch;
	size_t len;
	int i, ok = 1;
	(void)lcid;
	if (infoType != CT_CTYPE1)
		return 0;
	if (!utf8 && !(utf8 = newlocale(LC_CTYPE_MASK, "C.UTF-8", (locale_t)0)))
		return 0;
	previous = uselocale(utf8);
	memset(&state, 0, sizeof state);
	for (i = 0; i < count && ok; i++) {
		len = mbrtowc(&ch, text, MB_LEN_MAX, &state);
		if (len == 0 || len == (size_t)-1 || len == (size_t)-2)
			ok = 0;
		else {
			types[i] = iswpunct(ch) ? C1_PUNCT : 0;
			text += len;
		}
	}
	uselocale(previous);
	return ok;
}
