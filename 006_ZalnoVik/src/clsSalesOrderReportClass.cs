/*
 * Declares a creatable COM sales-order-report class whose only declared member, CleanUp, has no
 * managed body and is forwarded to the COM object by DispId.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ZalnoVik
{
    [ComImport]
    [Guid("D609EEBC-16E9-4F66-BF71-06929EBA171C")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ClassInterface(ClassInterfaceType.None)]
    public class clsSalesOrderReportClass : _clsSalesOrderReport, clsSalesOrderReport
    { 
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809359)]
        public virtual extern void CleanUp();
    }
}
