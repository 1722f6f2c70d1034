/* Stand-in for the licence dongle library SglW64.dll (a hardware security lock's API, a device
   that cannot be had here). Every function answers as the library does when no lock is plugged
   in: SGL_DGL_NOT_FOUND (1). It makes and checks no key and writes nothing back. */

#define SGL_DGL_NOT_FOUND 1

int SglSearchLock(int ProductId) { return SGL_DGL_NOT_FOUND; }
int SglReadSerialNumber(int ProductId, int *SerialNumber) { return SGL_DGL_NOT_FOUND; }
int SglReadProductId(int *ProductId) { return SGL_DGL_NOT_FOUND; }
int SglWriteProductId(int OldProductId, int NewProductId) { return SGL_DGL_NOT_FOUND; }
int SglReadConfig(int ProductId, int Category, int *Data) { return SGL_DGL_NOT_FOUND; }
int SglReadData(int ProductId, int Address, int Count, int *Data) { return SGL_DGL_NOT_FOUND; }
int SglWriteData(int ProductId, int Address, int Count, int *Data) { return SGL_DGL_NOT_FOUND; }
int SglReadCounter(int ProductId, int CntNum, int *Data) { return SGL_DGL_NOT_FOUND; }
int SglWriteCounter(int ProductId, int CntNum, int Data) { return SGL_DGL_NOT_FOUND; }
int SglCryptLock(int ProductId, int KeyNum, int CryptMode, int BlockCnt, int *Data) { return SGL_DGL_NOT_FOUND; }
int SglWriteKey(int ProductId, int KeyNum, int *Key) { return SGL_DGL_NOT_FOUND; }
int SglAuthentA(int *AuthentCode, int *AppRandNum, int *LibRandNum) { return SGL_DGL_NOT_FOUND; }
int SglAuthentB(int *LibRandNum) { return SGL_DGL_NOT_FOUND; }
