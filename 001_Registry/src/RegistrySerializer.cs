/*
 * Maps setting objects onto registry keys by reflection and back again. SerializeToRegistry and
 * DeserializeFromRegistry walk the same property list and test each property in the same order:
 * the encryption attribute first, then value-stored types, then class types, which recurse into a
 * subkey named after the property. Each property maps to a value or subkey of its own name, so the
 * walks share no state beyond the key passed in. ConvertFromRegistry turns every stored form back
 * into the property type.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Win32;

namespace Registry
{
    /// <summary>
    /// Stores settings in registry keys: primitives, strings and enums as values, object settings
    /// as a subkey holding one value per public read/write property and one nested subkey per
    /// property of another class type. Properties marked with EncryptedConfigurationItemAttribute
    /// are stored encrypted for the current user.
    /// </summary>
    internal static class RegistrySerializer
    {
        /// <summary>
        /// Returns null when the subkey is absent; DeserializeFromRegistry relies on that to skip
        /// nested objects that were never written.
        /// </summary>
        public static RegistryKey OpenSubKey(RegistryKey parent, string name, bool writable)
        {
            return parent.OpenSubKey(name, writable);
        }

        public static RegistryKey CreateSubKey(RegistryKey parent, string name)
        {
            return parent.CreateSubKey(name);
        }

        /// <summary>
        /// Returns default(T) when the value is absent.
        /// </summary>
        public static T GetRegistryValue<T>(RegistryKey key, string name)
        {
            var rawValue = key.GetValue(name);
            if (rawValue == null)
                return default(T);

            // A DWORD comes back as int and a string as string, and ChangeType then converts; for
            // example, a stored "1.5" read as double gives 1.5.
            return (T) ConvertFromRegistry(rawValue, typeof (T));
        }

        /// <summary>
        /// Integers are stored as DWORD and QWORD values, everything else as invariant culture
        /// text; a null value removes the value.
        /// </summary>
        public static void SetRegistryValue(RegistryKey key, Type type, string name, object value)
        {
            // The declared type, not the runtime type of value, picks the kind: an enum such as
            // Shade.Blue is stored as the text "Blue", and a bool is stored as "True".
            if (value == null)
                key.DeleteValue(name, false);
            else if (type == typeof (int))
                key.SetValue(name, value, RegistryValueKind.DWord);
            else if (type == typeof (long))
                key.SetValue(name, value, RegistryValueKind.QWord);
            else
                key.SetValue(name, Convert.ToString(value, CultureInfo.InvariantCulture), RegistryValueKind.String);
        }

        public static void SerializeToRegistry(object value, RegistryKey key, Type type)
        {
            if (value == null)
                return;

            foreach (var property in GetSettingProperties(type))
            {
                var propertyValue = property.GetValue(value, null);
                var propertyType = property.PropertyType;

                // The attribute is tested first, so a marked property is encrypted whatever its
                // type: its text form is protected and stored as REG_BINARY, and a null removes
                // the value.
                if (property.IsDefined(typeof (EncryptedConfigurationItemAttribute), true))
                {
                    if (propertyValue == null)
                        key.DeleteValue(property.Name, false);
                    else
                        key.SetValue(property.Name, Encrypt(Convert.ToString(propertyValue, CultureInfo.InvariantCulture)), RegistryValueKind.Binary);
                }
                else if (IsStoredAsValue(propertyType))
                {
                    SetRegistryValue(key, propertyType, property.Name, propertyValue);
                }
                else if (propertyType.IsClass)
                {
                    if (propertyValue == null)
                    {
                        key.DeleteSubKeyTree(property.Name, false);
                        continue;
                    }

                    // Every property of the nested type is rewritten or deleted, so values left by
                    // an earlier write of the same type do not survive.
                    using (var nestedKey = CreateSubKey(key, property.Name))
                    {
                        SerializeToRegistry(propertyValue, nestedKey, propertyType);
                    }
                }
            }
        }

        public static void DeserializeFromRegistry(object value, RegistryKey key, Type type)
        {
            if (value == null)
                return;

            foreach (var property in GetSettingProperties(type))
            {
                var propertyType = property.PropertyType;

                // The branches follow SerializeToRegistry's order, so each property is read in the
                // form it was written; a missing or non-binary value leaves the property as it is.
                if (property.IsDefined(typeof (EncryptedConfigurationItemAttribute), true))
                {
                    var encrypted = key.GetValue(property.Name) as byte[];
                    if (encrypted != null)
                        property.SetValue(value, ConvertFromRegistry(Decrypt(encrypted), propertyType), null);
                }
                else if (IsStoredAsValue(propertyType))
                {
                    var rawValue = key.GetValue(property.Name);
                    if (rawValue != null)
                        property.SetValue(value, ConvertFromRegistry(rawValue, propertyType), null);
                }
                else if (propertyType.IsClass)
                {
                    using (var nestedKey = OpenSubKey(key, property.Name, false))
                    {
                        if (nestedKey == null)
                            continue;

                        var nestedValue = property.GetValue(value, null);
                        // An existing nested instance is filled in place; otherwise a
                        // parameterless constructor builds one. If there is none, nestedValue
                        // stays null, the recursive call returns at once and the property is set
                        // to null.
                        var ctor = propertyType.GetConstructor(Type.EmptyTypes);
                        if (nestedValue == null && ctor != null)
                            nestedValue = ctor.Invoke(null);

                        DeserializeFromRegistry(nestedValue, nestedKey, propertyType);
                        property.SetValue(value, nestedValue, null);
                    }
                }
            }
        }

        /// <summary>
        /// Removes a setting whether it is stored as a subkey tree or as a value.
        /// </summary>
        public static void DeleteSubKey(RegistryKey key, string name)
        {
            // Both calls pass false, so a name that exists in neither form does not throw.
            key.DeleteSubKeyTree(name, false);
            key.DeleteValue(name, false);
        }

        private static PropertyInfo[] GetSettingProperties(Type type)
        {
            return Array.FindAll(type.GetProperties(BindingFlags.Public | BindingFlags.Instance),
                p => p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0);
        }

        private static bool IsStoredAsValue(Type type)
        {
            // Primitive covers int, long, bool, double, char and similar types, but not decimal or
            // DateTime. Those are structs that fit no branch above, so they are skipped.
            return type.IsPrimitive || type.IsEnum || type == typeof (string);
        }

        private static object ConvertFromRegistry(object rawValue, Type type)
        {
            // Enums are stored as names, which ChangeType cannot turn into an enum. Enum.Parse is
            // case-sensitive and throws on an unknown name.
            if (type.IsEnum)
                return Enum.Parse(type, rawValue.ToString());

            return Convert.ChangeType(rawValue, type, CultureInfo.InvariantCulture);
        }

        private static byte[] Encrypt(string plainText)
        {
            return ProtectedData.Protect(Encoding.UTF8.GetBytes(plainText), null, DataProtectionScope.CurrentUser);
        }

        private static string Decrypt(byte[] encrypted)
        {
            return Encoding.UTF8.GetString(ProtectedData.Unprotect(encrypted, null, DataProtectionScope.CurrentUser));
        }
    }
}
