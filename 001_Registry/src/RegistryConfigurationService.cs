using System;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Replay.ServiceHost.Contracts.Configuration;
using System.Globalization;
using System.Reflection;

namespace Registry
{
    /// <summary>
    /// Represents a namespace or grouping of configuration settings
    /// </summary>
    public sealed class RegistryConfigurationService : IConfigurationService
    {
        /// <summary>
        /// Using this format for the registry's root key is important so that it correlates
        /// with the root of the kiosk registry installs for easier understanding on the administrative
        /// side.
        /// </summary>
        private const string RegistryFlagNameTemplate = "{0}UsageFlag";
        /// <summary>
        /// For example, a key of "App" gives "App\InstallerParameters", and a parameter "Port"
        /// keeps its usage bits in "PortUsageFlag".
        /// </summary>
        private const string RegistryKeyTemplate = "{0}\\InstallerParameters";

        private readonly string _registryKey;
        private readonly string _registryBaseKeyName;
        private readonly Microsoft.Win32.RegistryKey _registryBaseKey;
        private bool _disposed;

        private readonly List<Action<ConfigurationChange>> _globalChangeCallbacks = new List<Action<ConfigurationChange>>();
        private readonly Dictionary<Type, List<Delegate>> _typeSpecificChangeCallbacks = new Dictionary<Type, List<Delegate>>();
        private readonly object _callbacksLock = new object();

        /// <summary>
        /// Readers share this lock while a writer holds it exclusively from GetWriter until the
        /// writer is disposed.
        /// </summary>
        private ReaderWriterLockSlim _lock = new ReaderWriterLockSlim();

        public RegistryConfigurationService(string registryKey, string registryBaseKey = "LocalMachine")
        {
            _registryKey = registryKey;
            _registryBaseKeyName = registryBaseKey;
            _registryBaseKey = GetBaseRegistryKeyByPath(registryBaseKey);
        }

        public string FullName
        {
            get { return _registryKey; }
        }

        public string RegistryBaseKeyName
        {
            get { return _registryBaseKeyName; }
        }

        public void RegisterCallback(Action<ConfigurationChange> changedCallback)
        {
            lock (_callbacksLock)
            {
                _globalChangeCallbacks.Add(changedCallback);
            }
        }

        public void RegisterCallback<T>(Action<ConfigurationChange<T>> changedCallback)
        {
            lock (_callbacksLock)
            {
                List<Delegate> callbacks;
                if (!_typeSpecificChangeCallbacks.TryGetValue(typeof (T), out callbacks))
                {
                    callbacks = new List<Delegate>();
                    _typeSpecificChangeCallbacks.Add(typeof (T), callbacks);
                }

                callbacks.Add(changedCallback);
            }
        }

        public void UnregisterCallback(Action<ConfigurationChange> changedCallback)
        {
            lock (_callbacksLock)
            {
                if (!_globalChangeCallbacks.Remove(changedCallback))
                {
                    // Removing a callback that was never registered is not an error; it is only
                    // logged.
                    Console.WriteLine("Unregister unknown callback failed");
                }
            }
        }

        public void UnregisterCallback<T>(Action<ConfigurationChange<T>> changedCallback)
        {
            lock (_callbacksLock)
            {
                List<Delegate> callbacks;
                _typeSpecificChangeCallbacks.TryGetValue(typeof (T), out callbacks);

                // A type with no registered callbacks yields null from TryGetValue, which is
                // treated the same as an unknown callback.
                if (callbacks == null || !callbacks.Remove(changedCallback))
                {
                    Console.WriteLine("Unregister unknown callback failed");
                }
            }
        }

        public IConfigurationReader GetReader()
        {
            try
            {
            }
            finally
            {
                // Entering the lock inside a finally block keeps a thread abort from landing
                // between acquiring the lock and leaving this block.
                _lock.EnterReadLock();
            }

            try
            {
                return new RegistryConfigurationReader(this, true);
            }
            catch
            {
                // If constructing the reader throws, the lock is released here because no reader
                // exists to release it on dispose.
                ReleaseReadLock();
                throw;
            }
        }

        public IConfigurationWriter GetWriter()
        {
            try
            {
            }
            finally
            {
                _lock.EnterWriteLock();
            }

            try
            {
                // The writer owns the write lock from here on, and its Dispose releases it, so
                // every writer must be disposed.
                return new RegistryConfigurationWriter(this);
            }
            catch
            {
                ReleaseWriteLock();
                throw;
            }
        }

        /// <summary>
        /// This is the catalog "Factory Method" that can be used to open a new configuration namespace
        /// based upon a given name
        /// </summary>
        /// <param name="name">The child namespace name</param>
        /// <returns></returns>
        public IConfigurationService OpenChildNamespace(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
                throw new ArgumentException("Child Namespace Name Must Not Be Empty");

            RegistryConfigurationService childNamespace = null;
            try
            {
                // The child shares the base hive name, and its path is the parent path plus a
                // backslash and the child name.
                childNamespace = new RegistryConfigurationService(_registryKey + "\\" + name, _registryBaseKeyName);

                return childNamespace;
            }
            catch
            {
                if (childNamespace != null)
                    childNamespace.Dispose();

                // Rethrow the exception
                throw;
            }
        }

        /// <summary>
        /// This command checks whether a parameter exists within the kiosk installer parameters registry key.
        /// </summary>
        /// <param name="registryParameterName">The registry parameter name.</param>
        /// <returns>True if and only if the parameter exists within the registry</returns>
        public bool IsExistingInstallerParameter(string registryParameterName)
        {
            var registryKey = string.Format(CultureInfo.InvariantCulture, RegistryKeyTemplate, _registryKey);

            return IsExistingParameter(registryKey, registryParameterName);
        }

        /// <summary>
        /// This method can be used to test for whether an already stored installer parameter has been used
        /// via setting the appropriate flag.
        /// </summary>
        /// <param name="registryParameterName">The name of the parameter</param>
        /// <param name="usageBit">The usage bit that is being tended</param>
        /// <returns>True if the user bit has not been set yet</returns>
        public bool IsUnusedInstallerParameter(string registryParameterName, int usageBit)
        {
            var flagKeyName = string.Format(CultureInfo.InvariantCulture, RegistryFlagNameTemplate, registryParameterName);
            var registryKey = string.Format(CultureInfo.InvariantCulture, RegistryKeyTemplate, _registryKey);

            // Returns null upon a missing subkey
            using (var registryFlags = RegistrySerializer.OpenSubKey(_registryBaseKey, registryKey, true))
            {
                if (registryFlags != null)
                {
                    var flagValue = registryFlags.GetValue(flagKeyName);
                    // A parameter with no flag value at all has never been used, so every usage
                    // bit counts as clear.
                    if (flagValue == null)
                        return true;

                    // Get the flag value and tests the bit position passed in
                    return (GetRegistryFlagValue(registryFlags, flagKeyName) & usageBit) == 0;
                }
            }

            // A missing InstallerParameters key reports the parameter as used, so callers do not
            // act on it.
            return false;
        }

        public bool IsExistingParameter(string registryKey, string parameterName)
        {
            using (var key = RegistrySerializer.OpenSubKey(_registryBaseKey, registryKey, false))
            {
                if (key != null)
                    return key.GetValue(parameterName) != null;
            }

            return false;
        }

        #region IConfigurationReader Members

        public IEnumerable<IConfigurationService> OpenChildNamespaces()
        {
            // Escape with empty collection if the parent doesn't contain any namespaces
            using (var subKey = _registryBaseKey.OpenSubKey(_registryKey))
            {
                if (subKey == null)
                    return Enumerable.Empty<IConfigurationService>();

                // Select is lazy, and each child namespace is created only while the result is
                // enumerated.
                return subKey.GetSubKeyNames().Select(OpenChildNamespace);
            }
        }

        public T GetInstallerParameter<T>(string registryParameterName, int usageBit)
        {
            // We declare this explicitly in case an exception is thrown during read so 
            // we can do our best to return non-garbage
            T parameterValue = default(T);

            var registryKey = string.Format(CultureInfo.InvariantCulture, RegistryKeyTemplate, _registryKey);

            // Returns null upon a missing subkey
            using (var registryFlags = RegistrySerializer.OpenSubKey(_registryBaseKey, registryKey, true))
            {
                if (registryFlags == null)
                {
                    // Return null if we didn't find the parameter since the parameters service collection was empty
                    return parameterValue;
                }

                var flagKeyName = string.Format(CultureInfo.InvariantCulture, RegistryFlagNameTemplate, registryParameterName);

                // A missing or non-integer flag value reads as 0, so OR-ing in the usage bit
                // starts from a clean set.
                var flagValue = GetRegistryFlagValue(registryFlags, flagKeyName);

                // This will handle any casting issues with the type for us
                var correctlyTypedValue = registryFlags.GetValue(registryParameterName);

                // Actually set the value if it exists, otherwise leave the default value for the method
                if (correctlyTypedValue != null)
                {
                    // Set it before setting the other flag just in case the cast throws an exception.
                    // This will allow us to be safe so nobody gets kicked out of service without redress.
                    parameterValue = (T) Convert.ChangeType(correctlyTypedValue, typeof (T), CultureInfo.InvariantCulture);

                    // We've successfully requested a value at this point so we need to flip the appropriate usage bit
                    registryFlags.SetValue(flagKeyName, flagValue | usageBit);
                }
            }

            return parameterValue;
        }
        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            if (!_disposed)
            {
                if (_lock != null)
                {
                    // After Dispose the lock is null, so GetReader and GetWriter would throw from
                    // then on.
                    _lock.Dispose();
                    _lock = null;
                }

                _disposed = true;
            }
        }

        #endregion

        internal bool TryReadDataFromRegistry<T>(string name, out T value)
        {
            RegistryKey subkey = null;
            try
            {
                value = default(T);

                var valueType = typeof(T);

                // Types with a parameterless constructor start as a fresh instance, which
                // DeserializeFromRegistry then fills in place.
                var ctor = valueType.GetConstructor(Type.EmptyTypes);
                if (ctor != null)
                    value = (T)ctor.Invoke(null);

                // Very simple one call read for primitive types or secondary indication of an error
                if (valueType.IsPrimitive || valueType == typeof(string))
                {
                    subkey = RegistrySerializer.OpenSubKey(_registryBaseKey, _registryKey, false);
                    if (subkey != null)
                    {
                        value = RegistrySerializer.GetRegistryValue<T>(subkey, name);
                        // A primitive or string is reported as found only when its value exists.
                        return subkey.GetValue(name) != null;

                    }
                }
                else
                {
                    // For more complex values, we open another level of subkey for the value itself and then work our way backwards reading
                    // values after constructing them as necessary
                    subkey = RegistrySerializer.OpenSubKey(_registryBaseKey, _registryKey + "\\" + name, false);

                    if (subkey != null)
                    {
                        // Make sure we're not trying to read the wrong value for this vessel type
                        var vesselTypeName = RegistrySerializer.GetRegistryValue<string>(subkey, string.Empty);

                        if (vesselTypeName == null)
                            return false;

                        // The default value of the setting's subkey records the type that wrote
                        // it; reading as any other type is refused.
                        if (vesselTypeName.Trim() != typeof (T).FullName.Trim())
                        {
                            throw new InvalidOperationException("Cannot Read Settings That Were Written With Another Object Type");
                        }

                        RegistrySerializer.DeserializeFromRegistry(value, subkey, valueType);

                        return true;
                    }
                }

                // Reaching here means the namespace key, or the setting's own subkey, does not
                // exist.
                return false;
            }
            catch (Exception)
            {
                // Consume this exception since the provided TryGet paradigm can tolerate exceptions
                Console.WriteLine("Error reading data from registry {0}\\{1}\\{2}", _registryBaseKeyName, _registryKey, name);
                value = default(T);
                return false;
            }
            finally
            { 
                if (subkey != null) subkey.Dispose();
            }
        }

        internal void CommitChanges(ICollection<RegistryConfigurationChange> pendingChanges)
        {
            RegistryKey subkey = null;
            RegistryKey deepSubkey = null;
            try
            {
                // The namespace key is created on first commit, so committing to a new namespace
                // does not fail.
                subkey = RegistrySerializer.OpenSubKey(_registryBaseKey, _registryKey, true) ?? RegistrySerializer.CreateSubKey(_registryBaseKey, _registryKey);

                foreach (var change in pendingChanges.Where(x => x.ChangeType == OperationType.Add || x.ChangeType == OperationType.Change))
                {
                    // Persist the data in the registry according to its type
                    var propertyType = change.PropertyType;
                    var propertyName = change.PropertyName;
                    var newValue = change.NewValue;

                    if (propertyType.IsPrimitive || propertyType == typeof (string))
                    {
                        RegistrySerializer.SetRegistryValue(subkey, propertyType, propertyName, newValue);
                    }
                    else
                    {
                        // Only the last object setting's key is closed in finally, so close the one before.
                        if (deepSubkey != null) deepSubkey.Close();
                        deepSubkey = RegistrySerializer.OpenSubKey(subkey, propertyName, true);
                        if (deepSubkey == null)
                        {
                            deepSubkey = RegistrySerializer.CreateSubKey(subkey, propertyName);

                            // Leave a type trail for the next read of the data to make sure it's read as the same type that was written unless
                            // it's being created as new
                            deepSubkey.SetValue(string.Empty, propertyType.FullName);
                        }
                        else
                        {
                            // Check for a change in type, which is not allowed
                            var originalTypeName = RegistrySerializer.GetRegistryValue<string>(deepSubkey, string.Empty);
                            if (originalTypeName != null && originalTypeName.Trim() != propertyType.FullName)
                                throw new InvalidOperationException("Cannot Overwrite Settings That Were Written With Another Object Type");
                        }

                        RegistrySerializer.SerializeToRegistry(change.NewValue, deepSubkey, propertyType);
                        
                        // Listeners are notified only for object settings, not for primitive or
                        // string settings.
                        OnSettingChanged(propertyName, newValue, change.OriginalValue);
                    }
                }

                // Deletion must happen as a separate operation because the params here represent the deltas that we can't expect
                // to be ordered correctly by virtue of the concurrent storage vessel.
                foreach (var change in pendingChanges.Where(x => x.ChangeType == OperationType.Delete))
                {
                    // Deletes run after all adds and changes, so a delete staged for a name always
                    // wins.
                    RegistrySerializer.DeleteSubKey(subkey, change.PropertyName);   
                }
            }
            finally
            {
                if (subkey != null) subkey.Close();
                if (deepSubkey != null) deepSubkey.Close();
            }
        }

        internal IDictionary<string,T> ReadAllSettings<T>()
        {
            RegistryKey subkey = null;
            var result = new Dictionary<string, T>();
            try
            {
                var valueType = typeof (T);
                subkey = RegistrySerializer.OpenSubKey(_registryBaseKey, _registryKey, false);

                if (subkey != null)
                {
                    foreach (var subSubkeyName in subkey.GetSubKeyNames())
                    {
                        using (var subSubKey = RegistrySerializer.OpenSubKey(subkey, subSubkeyName, false))
                        {
                            // Subkeys with no type name, or written for another type, are skipped
                            // silently instead of failing.
                            var typeName = subSubKey.GetValue(string.Empty);

                            // Only do the conversion if the types are compatible, this is different from the above method
                            // because we don't have all the key names so we only prefilter the data instead of probing for
                            // a value and erroring if the type is wrong.
                            if (typeName == null || typeName.ToString() != valueType.FullName)
                                continue;

                            var newObject = default(T);

                            var ctor = valueType.GetConstructor(Type.EmptyTypes);
                            if (ctor != null)
                                newObject = (T) ctor.Invoke(null);

                            RegistrySerializer.DeserializeFromRegistry(newObject, subSubKey, valueType);
                            result.Add(subSubkeyName, newObject);
                        }
                    }
                }
            }
            finally
            {
                if (subkey != null) subkey.Dispose();
            }
            return result;
        }

        internal void Rollback(ICollection<RegistryConfigurationChange> attemptedChanges)
        {
            using (var subkey = RegistrySerializer.OpenSubKey(_registryBaseKey, _registryKey, true))
            {
                // A missing namespace key means nothing was written, so there is nothing to undo.
                if (subkey == null) return;

                // Take care of additions first since they are generally less complicated
                foreach (var change in attemptedChanges.Where(x => x.ChangeType == OperationType.Add))
                {
                    if (change.PropertyType.IsPrimitive || change.PropertyType == typeof (string))
                    {
                        // Rollback removes added values, if the commit got as far as writing them,
                        // and restores originals for changed ones.
                        subkey.DeleteValue(change.PropertyName, false);
                    }
                    else
                    {
                        using (var objectKey = RegistrySerializer.OpenSubKey(subkey, change.PropertyName, true))
                        {
                            // A subkey whose type trail names another type was not written by this
                            // commit: it is the earlier setting that the commit refused to overwrite.
                            if (objectKey != null && RegistrySerializer.GetRegistryValue<string>(objectKey, string.Empty) == change.PropertyType.FullName)
                                subkey.DeleteSubKeyTree(change.PropertyName, false);
                        }
                    }
                }

                // Take care of modifications next because they bring back rows that exist.  The read
                // functions will create these keys if they don't exist.  A staged delete records no type or original
                // value to restore, and deletes run after every write, so a failed write has deleted nothing.
                foreach (var change in attemptedChanges.Where(x => x.ChangeType == OperationType.Change))
                {
                    if (change.PropertyType.IsPrimitive || change.PropertyType == typeof (string))
                    {
                        RegistrySerializer.SetRegistryValue(subkey, change.PropertyType, change.PropertyName, change.OriginalValue);
                    }
                    else
                    {
                        using (var objectKey = RegistrySerializer.OpenSubKey(subkey, change.PropertyName, true) ?? RegistrySerializer.CreateSubKey(subkey, change.PropertyName))
                        {
                            RegistrySerializer.SerializeToRegistry(change.OriginalValue, objectKey, change.PropertyType);
                        }
                    }
                }
            }
        }

        internal void ReleaseReadLock()
        {
            try
            {
            }
            finally
            {
                _lock.ExitReadLock();
            }
        }

        internal void ReleaseWriteLock()
        {
            try
            {
            }
            finally
            {
                _lock.ExitWriteLock();
            }
        }

        private void OnSettingChanged(string name, object newValue, object oldValue)
        {
            // Lock the callbacks so the lists are not modified while they are being read
            lock (_callbacksLock)
            {
                // Call all the global handlers
                foreach (var globalChangeCallback in _globalChangeCallbacks)
                {
                    CallChangeCallback(name, newValue, oldValue, globalChangeCallback);
                }

                // Call the specific change callbacks for the new value type
                List<Delegate> typedChangeCallbacks;
                // Typed listeners are matched on the exact runtime type of the new value;
                // listeners registered for a base type or interface are not called.
                if (_typeSpecificChangeCallbacks.TryGetValue(newValue.GetType(), out typedChangeCallbacks))
                {
                    foreach (var typeSpecificChangeCallback in typedChangeCallbacks)
                    {
                        CallChangeCallback(name, newValue, oldValue, typeSpecificChangeCallback);
                    }
                }
            }
        }

        private static void CallChangeCallback(string name, object newValue, object oldValue, Delegate callback)
        {
            // Callbacks run on thread pool tasks, so they may execute after the write lock is
            // released and in any order.
            Task.Factory.StartNew(() =>
            {
                var concreteType = typeof (ConfigurationChange<>).MakeGenericType(new Type[] { newValue.GetType() });
                // The arguments go to the constructor as name, old, new, with both values typed as
                // the new value's runtime type.
                var callbackParam = concreteType.GetConstructor(new Type[] {typeof (string), newValue.GetType(), newValue.GetType()}).Invoke(new[] {name, oldValue, newValue});

                callback.DynamicInvoke(new[] {callbackParam});
            }).ContinueWith(x => Console.WriteLine("Error invoking Registry Configuration Service callback."), TaskContinuationOptions.OnlyOnFaulted);
        }

        private static void CallChangeCallback(string name, object newValue, object oldValue, Action<ConfigurationChange> callback)
        {
            Task.Factory.StartNew(() => callback(new ConfigurationChange(name, newValue, oldValue)))
                .ContinueWith(x => Console.WriteLine("Error invoking Registry Configuration Service callback."), TaskContinuationOptions.OnlyOnFaulted);
        }

        private static RegistryKey GetBaseRegistryKeyByPath(string path)
        {
            // Names must match these hive names exactly, including case; anything else throws.
            switch (path)
            {
                case "ClassesRoot":
                    return Microsoft.Win32.Registry.ClassesRoot;
                case "CurrentConfig":
                    return Microsoft.Win32.Registry.CurrentConfig;
                case "CurrentUser":
                    return Microsoft.Win32.Registry.CurrentUser;
                case "LocalMachine":
                    return Microsoft.Win32.Registry.LocalMachine;
                case "PerformanceData":
                    return Microsoft.Win32.Registry.PerformanceData;
                case "Users":
                    return Microsoft.Win32.Registry.Users;
                default:
                    throw new ArgumentException(string.Format("Can Find Base Registry Key For Path {0}", path));
            }
        }

        /// <summary>
        /// This method is used to retrieve default 0 flag if the value isn't present
        /// </summary>
        /// <param name="registryKey"></param>
        /// <param name="registryFlagName"></param>
        /// <returns></returns>
        private static int GetRegistryFlagValue(Microsoft.Win32.RegistryKey registryKey, string registryFlagName)
        {
            var flagValue = registryKey.GetValue(registryFlagName);
            // Flags stored as anything other than a DWORD, such as a string, read as 0.
            if (!(flagValue is int))
                return 0;

            return (int)flagValue;
        }

        public bool IsKeyExisting()
        {
            using (var subKey = _registryBaseKey.OpenSubKey(_registryKey))
            {
                if (subKey != null)
                    return true;

                return false;
            }
        }

        public ICollection<string> GetSubkeyNames()
        {
            using (var subKey = _registryBaseKey.OpenSubKey(_registryKey))
            {
                if (subKey != null)
                    return subKey.GetSubKeyNames();

                return new List<string>();
            }
        }
    }
}
