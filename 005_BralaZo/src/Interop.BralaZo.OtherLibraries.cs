// Types of other Brarerix type libraries that BralaZo's purchase order (clsPorder___v1) names and
// that no part of this project holds: BrarerixCommonLib, BrarerixLib and BrarerixTaxSystemRates.
// They are declared here, in the namespaces their callers name, as interfaces only: nothing here
// calls a member of them.
namespace BrarerixCommonLib
{
    using System.Runtime.InteropServices;

    [ComImport, Guid("46ECDAB4-D97C-4930-A672-9820FF56D31D")]
    public interface stdFunctions
    {
    }
}

namespace BrarerixLib
{
    using System.Runtime.InteropServices;

    [ComImport, Guid("461C8F67-9B31-40D5-8F5A-FD9D9ACEABED")]
    public interface StdFunctions
    {
    }
}

namespace BrarerixTaxSystemRates
{
    using System.Runtime.InteropServices;

    [ComImport, Guid("B7CCAD32-B19A-4A1D-A78B-A294F0295663")]
    public interface TaxRate
    {
    }

    [ComImport, Guid("DABB8414-283D-4DE2-90A9-3AA91F9C1CCF")]
    public interface TaxRateCollection
    {
    }
}
