using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace Registry
{
	/// <summary>
	/// This is a simple extension method used for making a deep copy of generic object instances
	/// before returning or undergoing transformations or scrutiny by callers that could wreak havoc
	/// on the original object.
	/// </summary>
	internal static class DeepCopyExtension
	{
		/// <summary>
		/// Extension method which performs a deep copy on the given instance
		/// </summary>
		/// <typeparam name="T">The type of the instance</typeparam>
		/// <param name="input">The instance to be copied</param>
		/// <returns>A deep copy of the instance</returns>
		public static T DeepCopy<T>(this T input)
		{
			// If it's null, return immediately
			// The cast to object lets a null reference be detected for an unconstrained T without
			// boxing surprises for value types.
			if ((object)input == null)
				return default(T);

			// GetType is the runtime type, so a derived instance passed as its base type fails the
			// exact match check below.
			var instanceType = input.GetType();

			// Make sure that the user of the method gave a correct template argument
			if (instanceType != typeof(T))
			{
                throw new ArgumentException("The Runtime Type Of The Argument Must Match The Template Argument");
			}

			// If it's a value type, return immediately as well
			if (instanceType.IsValueType)
				return input;

			// If it implements ICloneable, just use that to get a copy
			var cloneable = input as ICloneable;
			// Types implementing ICloneable are trusted to return their own copy, which may be
			// shallow depending on the implementation.
			if (cloneable != null)
				return (T) cloneable.Clone();

			// If it doesn't, then we're stuck
			if (!instanceType.IsSerializable)
			{
                throw new ArgumentException("Unfortunately Only Serializable Types Can Be Deep Copied");
			}

			// At this point, we have a serializable type to copy and haven't already
			// proven that it's not a primitive type, which is the *only* thing that
			// can safely be returned as the argument itself.

			// I'm sure that someone will ask for why we even try to copy primitives and immutable
			// types in this method when we could just test and return because *copying* these
			// types will *still* return the same object instances.  Ultimately we want that behavior
			// because some decide to use Value Objects (immutable) instead of primitives rather than
			// hungarian notation patterns or otherwise.

			var formatter = new BinaryFormatter();
			T copy;
			using (var stream = new MemoryStream())
			{
				// Do the round trip
				formatter.Serialize(stream, input);
				// The stream must be rewound after writing, or Deserialize would start reading at
				// the end and fail.
				stream.Seek(0, SeekOrigin.Begin);
				copy = (T) formatter.Deserialize(stream);
			}

			// Return it!
			return copy;
		}

        /// <summary>
        /// Lets callers holding an object copy it as T; a failed cast is reported with the same
        /// ArgumentException as DeepCopy's type mismatch.
        /// </summary>
        public static T DeepCopyAs<T>(this object input)
        {
            try
            {
                return ((T)input).DeepCopy();
            }
            catch (InvalidCastException)
            {
                throw new ArgumentException("The Runtime Type Of The Argument Must Match The Template Argument");
            }
        }
	}
}
