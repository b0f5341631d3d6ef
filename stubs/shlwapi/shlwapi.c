/*
 * Stand-in for Windows' shlwapi.dll: only PathRelativePathTo, which RegisterDBModule's /r option
 * calls through DllImport("shlwapi.dll").  Mono finds this file as libshlwapi.so beside the exe.
 *
 * Computes the path from a folder (or a file's folder) to a file or folder, as the Windows function
 * does: ".\sub\file.dll" below the folder, "..\file.dll" above it.  Both '\' and '/' are read as
 * separators; the result uses '\'.  Returns 1 on success, 0 when the two paths share no root (e.g.
 * different drives) or the result doesn't fit in MAX_PATH characters.
 */
#include <string.h>
#include <strings.h>

#define MAX_PATH 260
#define FILE_ATTRIBUTE_DIRECTORY 0x10
#define MAX_PARTS 128

static int is_sep(char c)
{
	return c == '\\' || c == '/';
}

/* Splits a path into its root ("X:" or the leading separators) and its components. */
static int split(const char *path, char *buf, char **parts, const char **root, size_t *rootLen)
{
	int n = 0;
	char *p;

	strncpy(buf, path, 2 * MAX_PATH - 1);
	buf[2 * MAX_PATH - 1] = '\0';
	p = buf;
	*root = path;
	*rootLen = 0;
	if (p[0] != '\0' && p[1] == ':')
		*rootLen = 2;
	while (is_sep(path[*rootLen]))
		(*rootLen)++;
	p += *rootLen;
	while (*p != '\0' && n < MAX_PARTS) {
		while (is_sep(*p))
			*p++ = '\0';
		if (*p == '\0')
			break;
		parts[n++] = p;
		while (*p != '\0' && !is_sep(*p))
			p++;
	}
	return n;
}

static int append(char *out, const char *s)
{
	if (strlen(out) + strlen(s) >= MAX_PATH)
		return 0;
	strcat(out, s);
	return 1;
}

int PathRelativePathTo(char *outRelativePath, const char *fromPath, unsigned int fromAttributes,
	const char *toPath, unsigned int toAttributes)
{
	char fromBuf[2 * MAX_PATH], toBuf[2 * MAX_PATH];
	char *fromParts[MAX_PARTS], *toParts[MAX_PARTS];
	const char *fromRoot, *toRoot;
	size_t fromRootLen, toRootLen;
	int fromCount, toCount, common, i;

	(void)toAttributes;
	if (outRelativePath == NULL || fromPath == NULL || toPath == NULL)
		return 0;
	outRelativePath[0] = '\0';

	fromCount = split(fromPath, fromBuf, fromParts, &fromRoot, &fromRootLen);
	toCount = split(toPath, toBuf, toParts, &toRoot, &toRootLen);

	/* A file's own name isn't part of the folder the path starts from. */
	if (!(fromAttributes & FILE_ATTRIBUTE_DIRECTORY) && fromCount > 0)
		fromCount--;

	if (fromRootLen != toRootLen || (fromRootLen > 0 && strncasecmp(fromRoot, toRoot, fromRootLen < 2 ? fromRootLen : 2) != 0))
		return 0;

	common = 0;
	while (common < fromCount && common < toCount && strcasecmp(fromParts[common], toParts[common]) == 0)
		common++;
	if (common == 0 && fromRootLen == 0)
		return 0;

	if (common == fromCount) {
		if (!append(outRelativePath, "."))
			return 0;
	}
	else {
		for (i = common; i < fromCount; i++) {
			if (!append(outRelativePath, (i == common) ? ".." : "\\.."))
				return 0;
		}
	}
	for (i = common; i < toCount; i++) {
		if (!append(outRelativePath, "\\") || !append(outRelativePath, toParts[i])) {
			outRelativePath[0] = '\0';
			return 0;
		}
	}
	return 1;
}
