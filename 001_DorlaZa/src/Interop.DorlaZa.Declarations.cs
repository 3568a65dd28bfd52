namespace DorlaZa
{
    using System;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interface of FiltersClass: the default interface _Filters under the class's own name.
    /// </summary>
    [ComImport, Guid("D002A94F-D313-46F0-9774-0EBE7C7C5200"), CoClass(typeof(FiltersClass))]
    public interface Filters : _Filters
    {
    }

    [ComImport, Guid("3536166D-452C-4DB9-BC93-04FE5596DC7D"), CoClass(typeof(ResultSetColsClass)), DefaultMember("Value")]
    public interface ResultSetCols : _ResultSetCols
    {
    }

    [ComImport, Guid("DE84BF9D-E08A-467F-AAC6-70EC60A08141"), CoClass(typeof(SearchOptionClass))]
    public interface SearchOption : _SearchOption
    {
    }

    /// <summary>
    /// Coclass interface of StdFunctionsClass: its default interface together with the events of
    /// __StdFunctions.
    /// </summary>
    [ComImport, Guid("5B8DBAA8-64E2-4B4D-9F79-3B75A3B76751"), CoClass(typeof(StdFunctionsClass))]
    public interface StdFunctions : _StdFunctions, __StdFunctions_Event
    {
    }

    /// <summary>
    /// One selected row of the search dialog, as StdFunctions.Result hands it back. Nothing here
    /// calls a member of it, so it is declared without members.
    /// </summary>
    [ComImport, Guid("05F2DB19-6FC0-4E7B-B258-DFC006952FBF"), TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface ResultSet
    {
    }

    /// <summary>
    /// The managed event interface of the __StdFunctions source interface; __StdFunctions_EventProvider
    /// connects each handler to the component through a sink helper.
    /// </summary>
    [ComEventInterface(typeof(__StdFunctions), typeof(__StdFunctions_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __StdFunctions_Event
    {
        void add_CurrentActivity(__StdFunctions_CurrentActivityEventHandler handler);
        void remove_CurrentActivity(__StdFunctions_CurrentActivityEventHandler handler);
    }

    internal sealed partial class __StdFunctions_EventProvider
    {
#pragma warning disable CS0465 // a plain method that Dispose calls by name, not a destructor
        /// <summary>
        /// The cleanup that Dispose runs: unadvises every sink still attached and releases the
        /// connection point.
        /// </summary>
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__StdFunctions_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
#pragma warning restore CS0465
    }
}
