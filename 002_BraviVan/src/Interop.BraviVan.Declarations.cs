namespace BraviVan
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interface of databaseClass: the default interface _database together with the events
    /// of its source interface __database.
    /// </summary>
    [ComImport, Guid("F7B55C5C-1203-4870-B701-E698E78A9E1F"), CoClass(typeof(databaseClass))]
    public interface database : _database, __database_Event
    {
    }

    /// <summary>
    /// The managed event interface of the __database source interface. No caller here handles one of
    /// its events, so it is declared without members.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __database_Event
    {
    }

    /// <summary>
    /// The transaction isolation level of one connection handle. The level travels as its number;
    /// no caller here names one of its values.
    /// </summary>
    [Guid("AACE6890-C4F2-4F76-9A55-031E0DB41E77")]
    public enum Transaction_Isolation_Levels
    {
    }
}
