// Stand-in for the service host's configuration contracts, which can't be had here: only the
// members that the Registry library implements or calls.
using System;
using System.Collections.Generic;

namespace Replay.ServiceHost.Contracts.Configuration
{
    public interface IConfigurationService : IDisposable
    {
        string FullName { get; }
        IConfigurationReader GetReader();
        IConfigurationWriter GetWriter();
        IConfigurationService OpenChildNamespace(string name);
        IEnumerable<IConfigurationService> OpenChildNamespaces();
        void RegisterCallback(Action<ConfigurationChange> changedCallback);
        void RegisterCallback<T>(Action<ConfigurationChange<T>> changedCallback);
        void UnregisterCallback(Action<ConfigurationChange> changedCallback);
        void UnregisterCallback<T>(Action<ConfigurationChange<T>> changedCallback);
    }

    public interface IConfigurationReader : IDisposable
    {
        T ReadSetting<T>(string name);
        bool TryReadSetting<T>(string name, out T value);
        IDictionary<string, T> ReadAllSettings<T>();
    }

    public interface IConfigurationWriter : IConfigurationReader
    {
        void WriteSetting<T>(string name, T value);
        void WriteAllSettings<T>(IDictionary<string, T> settings);
        void DeleteSetting(string name);
        void CommitChanges();
        void RevertChanges();
    }

    public class ConfigurationChange
    {
        public ConfigurationChange(string name, object newValue, object oldValue)
        {
            Name = name;
            NewValue = newValue;
            OldValue = oldValue;
        }

        public string Name { get; private set; }
        public object NewValue { get; private set; }
        public object OldValue { get; private set; }
    }

    public class ConfigurationChange<T>
    {
        public ConfigurationChange(string name, T oldValue, T newValue)
        {
            Name = name;
            OldValue = oldValue;
            NewValue = newValue;
        }

        public string Name { get; private set; }
        public T NewValue { get; private set; }
        public T OldValue { get; private set; }
    }
}
