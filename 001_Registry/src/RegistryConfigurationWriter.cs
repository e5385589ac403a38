/*
 * Stages setting writes and deletes in memory, keyed by name, and hands them to the owning service
 * in one commit. The service enters its write lock before constructing a writer, and Dispose
 * discards whatever is still staged and exits that lock, so every writer must be disposed. Reads
 * through the writer see staged values before falling back to the registry. A failed commit asks
 * the service to roll back the attempted changes and rethrows, leaving them staged until
 * RevertChanges or Dispose.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Replay.ServiceHost.Contracts.Configuration;

namespace Registry
{
    public sealed class RegistryConfigurationWriter : IConfigurationWriter
    {
        private readonly RegistryConfigurationService _service;
        private bool _disposed;

        /// <summary>
        /// One entry per name, so a later write or delete of the same name replaces the earlier
        /// staged change; writing "Port" and then deleting it leaves only the delete.
        /// </summary>
        private readonly ConcurrentDictionary<string, RegistryConfigurationChange> _pendingChanges = new ConcurrentDictionary<string, RegistryConfigurationChange>();

        internal RegistryConfigurationWriter(RegistryConfigurationService service)
        {
            _service = service;
        }

        public void WriteSetting<T>(string name, T value)
        {
            StageAddOrUpdate(name, value);

        }

        public void WriteAllSettings<T>(IDictionary<string, T> settings)
        {
            foreach (var setting in settings)
            {
                StageAddOrUpdate(setting.Key, setting.Value);
            }
        }

        public void DeleteSetting(string name)
        {
            StageDelete(name);
        }

        public void CommitChanges()
        {
            try
            {
                _service.CommitChanges(_pendingChanges.Values);
                // Cleared only after a successful commit, because on failure the catch below still
                // needs the staged changes for Rollback.
                _pendingChanges.Clear();
            }
            catch
            {
                // Roll back all previous changes
                _service.Rollback(_pendingChanges.Values);
                throw;
            }
        }

        public void RevertChanges()
        {
            _pendingChanges.Clear();
        }

        public T ReadSetting<T>(string name)
        {
            T value;
            if (!TryReadSetting(name, out value))
            {
                // A missing setting comes back as a new instance when T has a public parameterless
                // constructor, otherwise as default(T), such as 0 for int or null for string.
                value = default(T);
                var ctor = typeof (T).GetConstructor(Type.EmptyTypes);
                if (ctor != null)
                    value = (T) ctor.Invoke(null);
            }

            return value;
        }

        public bool TryReadSetting<T>(string name, out T value)
        {
            RegistryConfigurationChange change;
            // A staged value is deep-copied as T, so reading it as a type other than the one it
            // was written with throws ArgumentException rather than returning false.
            if (_pendingChanges.TryGetValue(name, out change))
            {
                // A staged delete reads as missing
                if (change.ChangeType == OperationType.Delete)
                {
                    value = default(T);
                    return false;
                }

                // Return a copy of the pending new value
                value = change.NewValue.DeepCopyAs<T>();
                return true;
            }

            return _service.TryReadDataFromRegistry(name, out value);
        }

        public IDictionary<string, T> ReadAllSettings<T>()
        {
            var settings = _service.ReadAllSettings<T>();

            // Need to enum the pending changes since they may have values
            // that don't match original result set and may have settings
            // that don't exist in the registry as saved settings
            foreach (var change in _pendingChanges.Where(change => change.Value.NewValue is T))
            {
                // Staged values overwrite or extend the registry results.
                settings[change.Key] = change.Value.NewValue.DeepCopyAs<T>();
            }

            // Staged deletes are removed from them.
            foreach (var change in _pendingChanges.Where(change => change.Value.ChangeType == OperationType.Delete))
            {
                // Staged deletes carry no NewValue, so the loop above skips them; this loop
                // removes their names even when the registry still holds the setting.
                settings.Remove(change.Key);
            }

            return settings;
        }

        public void Dispose()
        {
            if (!_disposed)
            {
                try
                {
                    RevertChanges();
                }
                finally
                {
                    _service.ReleaseWriteLock();
                }

                _disposed = true;
            }
        }

        /// <summary>
        /// The new value is deep-copied here, so the caller's later mutations never reach the
        /// commit; DeepCopy throws when the runtime type differs from T or when the type is neither
        /// cloneable nor serializable.
        /// </summary>
        private void StageAddOrUpdate<T>(string name, T newValue)
        {
            // Build the change object
            var change = new RegistryConfigurationChange
            {
                PropertyName = name,
                PropertyType = typeof (T),
                NewValue = newValue.DeepCopy(),
            };

            // Try to read the current value to decide between a change and an add
            T oldValue;
            // A value already in the registry makes this a Change that keeps the old value for
            // Rollback to restore; otherwise it is an Add, whose written value Rollback removes.
            if (_service.TryReadDataFromRegistry(name, out oldValue))
            {
                change.OriginalValue = oldValue;
                change.ChangeType = OperationType.Change;
            }
            else
            {
                change.OriginalValue = null;
                change.ChangeType = OperationType.Add;
            }
            _pendingChanges[name] = change;
        }

        private void StageDelete(string name)
        {
            var change = new RegistryConfigurationChange
            {
                PropertyName = name,
                ChangeType = OperationType.Delete
            };
            _pendingChanges[name] = change;
        }
    }
}
