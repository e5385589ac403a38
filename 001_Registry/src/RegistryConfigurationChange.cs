using System;

namespace Registry
{
    /// <summary>
    /// One staged write or delete; CommitChanges applies it and Rollback uses OriginalValue to
    /// restore the previous state.
    /// </summary>
    internal class RegistryConfigurationChange
    {
        /// <summary>
        /// This is the property type that is being changed in the configuration
        /// </summary>
        public Type PropertyType { get; set; }

        /// <summary>
        /// This is the name of the property that represents the setting name
        /// of the setting being modified.
        /// </summary>
        public string PropertyName { get; set; }

        /// <summary>
        /// The original value is set to null for adds and is the setting value
        /// for updates.
        /// </summary>
        public object OriginalValue { get; set; }

        /// <summary>
        /// The new value for the setting is always sent in adds and updates.  For
        /// deletes, the new value is null.
        /// </summary>
        public object NewValue { get; set; }

        /// <summary>
        /// The type of change is set to one of the setting change types.
        /// </summary>
        public OperationType ChangeType { get; set; }
    }
}
