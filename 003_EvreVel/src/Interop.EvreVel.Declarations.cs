using System.Runtime.InteropServices;

namespace EvreVel
{
/// <summary>
/// The journal functions of this library, as BralaZo's purchase order holds them (JournalSet).
/// Nothing calls a member of it, so it is declared without members.
/// </summary>
[ComImport, Guid("23D63F3E-3B5D-4B3E-BA25-97DDB30562C3")]
public interface StdFunctions
{
}
}
