/* Stand-in for Windows' CryptUI.dll, which can't be had here. The certificate viewer dialog
   CryptUIDlgViewCertificate answers as if the dialog had been shown and closed unchanged:
   TRUE, with *pfPropertiesChanged set to FALSE. A missing view structure fails (FALSE). */
int CryptUIDlgViewCertificate(const void *pCertViewInfo, int *pfPropertiesChanged)
{
    if (pCertViewInfo == 0)
        return 0;
    if (pfPropertiesChanged != 0)
        *pfPropertiesChanged = 0;
    return 1;
}
