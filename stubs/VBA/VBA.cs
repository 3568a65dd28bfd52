// Stands in for the VBA type library of the Visual Basic 6 run-time (msvbvm60.dll): the Collection
// object and the VbVarType enumeration that the Brarerix interop parts (001-006) name in their
// COM signatures. Declared interop-style, as tlbimp would, with only what those parts use; there is
// no COM here, so nothing is implemented.
namespace VBA
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The VB6 Collection object. The parts only pass it in and out of COM members as an interface
    /// pointer and call nothing on it.
    /// </summary>
    [ComImport, Guid("106EFC26-1A17-460C-AA65-059873685D46"), TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface Collection
    {
    }

    /// <summary>
    /// The variant type codes of the VB6 run-time; the parts pass one to the component by value and
    /// name none of its members.
    /// </summary>
    [Guid("9F8F8CFD-6179-4BA0-9EE8-7336DD2458E2")]
    public enum VbVarType
    {
    }
}
