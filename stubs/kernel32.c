/*
 * Stand-in for the three kernel32 functions ScannerMng calls to load the scanner driver by
 * file name, over dlopen, dlsym and dlclose. ScannerMng.dll.config maps "kernel32.dll" to it.
 */
#include <dlfcn.h>

void *LoadLibraryA(const char *fileName) { return dlopen(fileName, RTLD_NOW); }

void *GetProcAddress(void *module, const char *procName) { return dlsym(module, procName); }

int FreeLibrary(void *module) { return dlclose(module) == 0; }
