/*
 * COM HRESULT constants, cast unchecked so the values above 0x7FFFFFFF fit a signed int like
 * Exception.HResult.
 */
using Outlook = Microsoft.Office.Interop.Outlook;

namespace OfficeCommand
{
    public static class HResultCodes
    {
        public const int RPC_E_SERVERCALL_RETRYLATER = unchecked((int)0x8001010A);
        public const int MK_E_UNAVAILABLE = unchecked((int)0x800401E3);
    }
}
