// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// Csla.Data: ConnectionManager (one shared open connection per database) and SafeDataReader.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;

namespace Csla.Data
{
    /// <summary>Shares one open connection per connection string on the current thread; the connection
    /// closes when the last user disposes its manager.</summary>
    public class ConnectionManager<C> : IDisposable where C : IDbConnection, new()
    {
        [ThreadStatic] private static Dictionary<string, ConnectionManager<C>> _managers;

        private readonly string _key;
        private int _refCount;

        private ConnectionManager(string connectionString, string key)
        {
            _key = key;
            Connection = new C();
            Connection.ConnectionString = connectionString;
            Connection.Open();
        }

        /// <summary>The manager for a connection string named in the configuration file.</summary>
        public static ConnectionManager<C> GetManager(string database) { return GetManager(database, true); }

        /// <summary>isDatabaseName False means database is itself the connection string.</summary>
        public static ConnectionManager<C> GetManager(string database, bool isDatabaseName)
        {
            if (isDatabaseName)
            {
                var setting = ConfigurationManager.ConnectionStrings[database];
                if (setting == null) throw new ConfigurationErrorsException("Database name not found in configuration: " + database);
                database = setting.ConnectionString;
            }
            if (_managers == null) _managers = new Dictionary<string, ConnectionManager<C>>();
            var key = "__db:" + database;
            ConnectionManager<C> mgr;
            if (!_managers.TryGetValue(key, out mgr))
            {
                mgr = new ConnectionManager<C>(database, key);
                _managers[key] = mgr;
            }
            mgr._refCount++;
            return mgr;
        }

        public C Connection { get; }

        public int RefCount { get { return _refCount; } }

        /// <summary>A manager seen through its connection only; disposing it releases the manager.</summary>
        public sealed class ManagedConnection : IDisposable
        {
            private readonly ConnectionManager<C> _manager;

            internal ManagedConnection(ConnectionManager<C> manager) { _manager = manager; }

            public C Connection { get { return _manager.Connection; } }

            public void Dispose() { _manager.Dispose(); }
        }

        public static implicit operator ManagedConnection(ConnectionManager<C> manager) { return new ManagedConnection(manager); }

        public void Dispose()
        {
            if (_refCount == 0) return;
            _refCount--;
            if (_refCount > 0) return;
            Connection.Close();
            Connection.Dispose();
            if (_managers != null && _managers.TryGetValue(_key, out var current) && ReferenceEquals(current, this)) _managers.Remove(_key);
        }
    }

    /// <summary>Wraps a data reader so that database nulls read as empty values (empty string, zero, False, MinValue).</summary>
    public class SafeDataReader : IDataReader
    {
        public SafeDataReader(IDataReader dataReader) { DataReader = dataReader; }

        protected IDataReader DataReader { get; }

        public virtual string GetString(string name) { return GetString(GetOrdinal(name)); }
        public virtual string GetString(int i) { return DataReader.IsDBNull(i) ? string.Empty : DataReader.GetString(i); }
        public virtual object GetValue(string name) { return GetValue(GetOrdinal(name)); }
        public virtual object GetValue(int i) { return DataReader.IsDBNull(i) ? null : DataReader.GetValue(i); }
        public virtual int GetInt32(string name) { return GetInt32(GetOrdinal(name)); }
        public virtual int GetInt32(int i) { return DataReader.IsDBNull(i) ? 0 : DataReader.GetInt32(i); }
        public virtual double GetDouble(int i) { return DataReader.IsDBNull(i) ? 0 : DataReader.GetDouble(i); }
        public virtual SmartDate GetSmartDate(string name) { return GetSmartDate(GetOrdinal(name), true); }
        public virtual SmartDate GetSmartDate(int i) { return GetSmartDate(i, true); }
        public virtual SmartDate GetSmartDate(string name, bool minIsEmpty) { return GetSmartDate(GetOrdinal(name), minIsEmpty); }
        public virtual SmartDate GetSmartDate(int i, bool minIsEmpty)
        {
            return DataReader.IsDBNull(i) ? new SmartDate(minIsEmpty) : new SmartDate(DataReader.GetDateTime(i), minIsEmpty);
        }
        public virtual Guid GetGuid(int i) { return DataReader.IsDBNull(i) ? Guid.Empty : DataReader.GetGuid(i); }
        public virtual bool Read() { return DataReader.Read(); }
        public virtual bool NextResult() { return DataReader.NextResult(); }
        public virtual void Close() { DataReader.Close(); }
        public virtual int Depth { get { return DataReader.Depth; } }
        public virtual int FieldCount { get { return DataReader.FieldCount; } }
        public virtual bool GetBoolean(string name) { return GetBoolean(GetOrdinal(name)); }
        public virtual bool GetBoolean(int i) { return !DataReader.IsDBNull(i) && DataReader.GetBoolean(i); }
        public virtual byte GetByte(string name) { return GetByte(GetOrdinal(name)); }
        public virtual byte GetByte(int i) { return DataReader.IsDBNull(i) ? (byte)0 : DataReader.GetByte(i); }
        public virtual long GetBytes(string name, long fieldOffset, byte[] buffer, int bufferOffset, int length) { return GetBytes(GetOrdinal(name), fieldOffset, buffer, bufferOffset, length); }
        public virtual long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferOffset, int length)
        {
            return DataReader.IsDBNull(i) ? 0 : DataReader.GetBytes(i, fieldOffset, buffer, bufferOffset, length);
        }
        public virtual char GetChar(int i) { return DataReader.IsDBNull(i) ? char.MinValue : DataReader.GetChar(i); }
        public virtual long GetChars(int i, long fieldOffset, char[] buffer, int bufferOffset, int length)
        {
            return DataReader.IsDBNull(i) ? 0 : DataReader.GetChars(i, fieldOffset, buffer, bufferOffset, length);
        }
        public virtual IDataReader GetData(string name) { return GetData(GetOrdinal(name)); }
        public virtual IDataReader GetData(int i) { return DataReader.GetData(i); }
        public virtual string GetDataTypeName(int i) { return DataReader.GetDataTypeName(i); }
        public virtual DateTime GetDateTime(string name) { return GetDateTime(GetOrdinal(name)); }
        public virtual DateTime GetDateTime(int i) { return DataReader.IsDBNull(i) ? DateTime.MinValue : DataReader.GetDateTime(i); }
        public virtual decimal GetDecimal(string name) { return GetDecimal(GetOrdinal(name)); }
        public virtual decimal GetDecimal(int i) { return DataReader.IsDBNull(i) ? 0m : DataReader.GetDecimal(i); }
        public virtual Type GetFieldType(int i) { return DataReader.GetFieldType(i); }
        public virtual float GetFloat(int i) { return DataReader.IsDBNull(i) ? 0f : DataReader.GetFloat(i); }
        public virtual short GetInt16(string name) { return GetInt16(GetOrdinal(name)); }
        public virtual short GetInt16(int i) { return DataReader.IsDBNull(i) ? (short)0 : DataReader.GetInt16(i); }
        public virtual long GetInt64(int i) { return DataReader.IsDBNull(i) ? 0L : DataReader.GetInt64(i); }
        public virtual string GetName(int i) { return DataReader.GetName(i); }
        public int GetOrdinal(string name) { return DataReader.GetOrdinal(name); }
        public virtual DataTable GetSchemaTable() { return DataReader.GetSchemaTable(); }
        public virtual int GetValues(object[] values) { return DataReader.GetValues(values); }
        public virtual bool IsClosed { get { return DataReader.IsClosed; } }
        public virtual bool IsDBNull(string name) { return IsDBNull(GetOrdinal(name)); }
        public virtual bool IsDBNull(int i) { return DataReader.IsDBNull(i); }
        public virtual object this[string name] { get { return this[GetOrdinal(name)]; } }
        public virtual object this[int i] { get { return DataReader.IsDBNull(i) ? null : DataReader[i]; } }
        public virtual int RecordsAffected { get { return DataReader.RecordsAffected; } }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing) DataReader.Dispose();
        }
    }
}
