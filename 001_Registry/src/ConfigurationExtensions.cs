using Replay.ServiceHost.Contracts.Configuration;
using System;
namespace Registry
{
    /// <summary>
    /// Each helper opens its own reader or writer and disposes it before returning, so the shared
    /// lock is held only for the one operation.
    /// </summary>
    public static class ConfigurationExtensions
    {
        public static T ReadSingleSetting<T>(this IConfigurationService configurationService, string name) where T : new()
        {
            using (var reader = configurationService.GetReader())
            {
                return reader.ReadSetting<T>(name);
            }
        }
        /// <summary>
        /// Reads a setting if it exists otherwise a default value is created, stored, and returned. The creation of default value is thread safe
        /// </summary>
        public static T ReadSingleSettingOrDefault<T>(this IConfigurationService configurationService, string name, Func<T> defaultValueInitializer) where T : new()
        {
            // IMPORTANT: This method uses a writer's default value feature and wraps it all in a single using block. 
            // Do not remove the default value manipulation unless you also break apart the using block so close releases the writer lock

            using (var writer = configurationService.GetWriter())
            {
                T value;
                // The read and the default write happen under the same write lock, so two callers
                // racing on a missing setting create the default only once.
                if (!writer.TryReadSetting(name, out value))
                {
                    value = defaultValueInitializer();
                    writer.WriteSetting(name, value);
                    // Without this commit the staged default is discarded when the writer is
                    // disposed, and the next read would run the initializer again.
                    writer.CommitChanges();
                }

                return value;
            }
        }

        public static bool TryReadSingleSetting<T>(this IConfigurationService configurationService, string name, out T value) where T : new()
        {
            using (var reader = configurationService.GetReader())
            {
                return reader.TryReadSetting(name, out value);
            }
        }

        public static void WriteSingleSetting<T>(this IConfigurationService configurationService, string name, T value) where T : new()
        {
            using (var writer = configurationService.GetWriter())
            {
                writer.WriteSetting(name, value);
                writer.CommitChanges();
            }
        }

        public static void DeleteSingleSetting(this IConfigurationService configurationService, string name)
        {
            using (var writer = configurationService.GetWriter())
            {
                writer.DeleteSetting(name);
                writer.CommitChanges();
            }
        }

        /// <summary>
        /// Stages the default on the caller's writer but does not commit it; the caller's
        /// CommitChanges decides whether it is persisted.
        /// </summary>
        public static T ReadSingleSettingOrDefault<T>(this IConfigurationWriter configurationWriter, string name, T defaultValue) where T : new()
        {
            T value;
            if (!configurationWriter.TryReadSetting(name, out value))
            {
                configurationWriter.WriteSetting(name, defaultValue);
                value = defaultValue;
            }
            return value;
        } 
    }
}
