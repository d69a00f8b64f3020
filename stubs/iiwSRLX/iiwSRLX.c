/*
 * Stand-in for the native licence library iiwSRLX.DLL, which can't be had off Windows.
 * It only lets License run here: it holds no licence and always refuses. It shows no window,
 * and each entry point prints one line to standard error: the call, its main inputs and its
 * answer. Built by gcc into a shared object named exactly iiwSRLX.DLL (see the .vbproj).
 * The arguments follow License's Declare statements and its APP_INFO and REG_INFO structures.
 */
#include <stdio.h>
#include <string.h>

#define LIC_ERR_NOFILE (-1)

typedef struct {
	char AppName[32];
	char AppTitle[64];
	int MajorVersion;
	int MinorVersion;
	int Revision;
	int Copyright;
} APP_INFO;

typedef struct {
	char SerialNumber[32];
	char UserName[48];
	char CompanyName[48];
	char Extra[128];
} REG_INFO;

static int answer_app(const char *call, const char *what, int hWnd, const APP_INFO *app, int result)
{
	fprintf(stderr, "iiwSRLX stand-in: %s(hWnd=%d)%s: %.64s, %.32s %d.%d.%d -> %d\n", call, hWnd, what,
		app->AppTitle, app->AppName, app->MajorVersion, app->MinorVersion, app->Revision, result);
	return result;
}

static int answer_name(const char *call, const char *szApplication, int userID, int result)
{
	fprintf(stderr, "iiwSRLX stand-in: %s(%s, session %d) -> %d\n", call, szApplication, userID, result);
	return result;
}

int LKS_CHECK(int hWnd, APP_INFO *lpsAppInfo, REG_INFO *lpsRegInfo)
{
	return answer_app("LKS_CHECK", "", hWnd, lpsAppInfo, 0);
}

int LKS_STARTUP(int hWnd, APP_INFO *lpsAppInfo, REG_INFO *lpsRegInfo, int dwShowDlg)
{
	return answer_app("LKS_STARTUP", dwShowDlg ? " splash shown" : " splash hidden", hWnd, lpsAppInfo, 0);
}

int LKS_ABOUT(int hWnd, APP_INFO *lpsAppInfo, REG_INFO *lpsRegInfo)
{
	return answer_app("LKS_ABOUT", " about", hWnd, lpsAppInfo, 0);
}

int LKS_REFRESH(int hWnd, char *szApplication, int *lpdwUserID)
{
	return answer_name("LKS_REFRESH", szApplication, *lpdwUserID, 0);
}

int LKS_CLEAR(int hWnd, char *szApplication, int *lpdwUserID, int wValue)
{
	return answer_name("LKS_CLEAR", szApplication, *lpdwUserID, 0);
}

int DO_CHECK(char *szApplication, int dwMajorVersion)
{
	fprintf(stderr, "iiwSRLX stand-in: DO_CHECK(%s, version %d) -> %d\n", szApplication, dwMajorVersion, LIC_ERR_NOFILE);
	return LIC_ERR_NOFILE;
}

int DO_REFRESH(char *szApplication, int *lpdwUserID)
{
	return answer_name("DO_REFRESH", szApplication, *lpdwUserID, LIC_ERR_NOFILE);
}

int DO_CLEAR(char *szApplication, int *lpdwUserID)
{
	return answer_name("DO_CLEAR", szApplication, *lpdwUserID, 0);
}

int CSN(char *szApplication)
{
	fprintf(stderr, "iiwSRLX stand-in: CSN(%s) -> %d\n", szApplication, LIC_ERR_NOFILE);
	return LIC_ERR_NOFILE;
}

int GET_ERROR_STRING(int dwErrorCode, char *szErrBuf, int dwErrBufLen)
{
	const char *text = dwErrorCode == LIC_ERR_NOFILE ? "License file was not found" : "";
	int length = (int)strlen(text);
	if (length > 0 && dwErrBufLen > 0)
		snprintf(szErrBuf, (size_t)dwErrBufLen, "%s", text);
	fprintf(stderr, "iiwSRLX stand-in: GET_ERROR_STRING(%d) -> %d \"%s\"\n", dwErrorCode, length, text);
	return length;
}
