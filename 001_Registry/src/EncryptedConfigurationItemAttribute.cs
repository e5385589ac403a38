using System;

namespace Registry
{
	/// <summary>
	/// This attribute is useful for marking properties that have values that should
	/// be encrypted whenever they're persisted for security reasons.
	/// 
	/// This encryption attribute will be respected as long as the underlying configuration
	/// service supports it.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, AllowMultiple=false, Inherited=true)]
	public sealed class EncryptedConfigurationItemAttribute : Attribute
	{}
}
