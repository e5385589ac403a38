/*
 * Reads settings through the owning service and, on Dispose, exits the read lock that the service
 * entered before constructing the reader. Each reader must therefore be disposed once per
 * GetReader call, and repeated Dispose calls are ignored.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Replay.ServiceHost.Contracts.Configuration;

namespace Registry
{
	/// <summary>
	/// Reads name/value pairs from the registry scheme
	/// </summary>
	public sealed class RegistryConfigurationReader : IConfigurationReader
	{
		private readonly RegistryConfigurationService _service;
		private readonly bool _releaseReadLock;
		private bool _disposed;


        internal RegistryConfigurationReader(RegistryConfigurationService service, bool releaseReadLock)
		{
			_service = service;
			_releaseReadLock = releaseReadLock;
		}

	    #region IConfigurationReader Members

		public T ReadSetting<T>(string name)
		{
            T value;
		    if (!_service.TryReadDataFromRegistry(name, out value))
			{
				// On a miss, a type with a public parameterless constructor yields a fresh
				// instance, while others, such as int or string, yield default(T).
				value = default(T);
				ConstructorInfo ctor = typeof(T).GetConstructor(Type.EmptyTypes);
				if (ctor != null)
					return (T) ctor.Invoke(null);
			}
			
			return value;
		}

		public bool TryReadSetting<T>(string name, out T value)
		{
			return _service.TryReadDataFromRegistry<T>(name, out value);
		}

		public IDictionary<string, T> ReadAllSettings<T>()
		{
            return _service.ReadAllSettings<T>();
		}

		#endregion

		#region IDisposable Members

		public void Dispose()
		{
            if (_disposed) return;
            if (_releaseReadLock)
            {
                _service.ReleaseReadLock();
            }

            _disposed = true;
		}

		#endregion
	}
}
