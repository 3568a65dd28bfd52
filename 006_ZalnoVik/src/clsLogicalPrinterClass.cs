/*
 * Declares a creatable COM logical-printer class whose only declared member, CleanUp, has no
 * managed body and is forwarded to the COM object by DispId.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ZalnoVik
{
    [ComImport]
    [Guid("76C5F20E-E7F0-41C9-A5F1-0AC2E51BB4F9")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class clsLogicalPrinterClass : _clsLogicalPrinter, clsLogicalPrinter
    {
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809358)]
        public virtual extern void CleanUp();
    }
}
