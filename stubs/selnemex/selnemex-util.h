/* Stand-in header: declarations of the file key/value store exported by the stand-in
 * libselnemex-util.so (selnemex-util.c), which replaces the closed native utility library
 * the Outlook add-in in src/ binds (src/SelnemexUtil.vb, src/SelnemexKvStore.vb). */
#ifndef SELNEMEX_UTIL_H
#define SELNEMEX_UTIL_H
#include <stdint.h>

void *ruNewFileStore(const char *folder, int *code);
int ruFileStoreSet(void *kvs, const char *key, const char *val, int64_t len);
int ruFileStoreGet(void *kvs, const char *key, char **val, int64_t *len);
int ruFileStoreList(void *kvs, const char *prefix, char **result);
void *ruClear(void *o);

#endif
