// Stand-in for CSLA .NET (not served by any registry): written from the platform's callers.
namespace Csla
{
}
