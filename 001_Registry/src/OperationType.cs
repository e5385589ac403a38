namespace Registry
{
    /// <summary>
    /// The kind of change that a staged RegistryConfigurationChange applies.
    /// </summary>
    internal enum OperationType
    {
        Add,
        Change,
        Delete
    }
}
