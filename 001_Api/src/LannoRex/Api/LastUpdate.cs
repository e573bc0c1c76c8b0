/*
 * Reads the record of an application's most recent update from the registry, checking the
 * per-machine store and then the per-user store for a completion time under a key name built from
 * the application id. The store with the newer valid time wins, with ties going to the per-user
 * store, and that store's key is reopened to fill in versions, log path, error text and outcome.
 * StoreRoot and StoreKey wrap either a RegistryKey or a RegistryKeyWrapper, so that one reading
 * path serves both stores. Unreadable or malformed values leave their fields at defaults instead
 * of throwing.
 */
using System;
using System.Globalization;
using System.IO;
using System.Security;
using Microsoft.Win32;
using System.Xml;
using System.Security.Principal;
using System.Runtime.InteropServices;

namespace LannoRex.Api;

public class LastUpdate
{
	private Guid applicationId;
	private DateTime completedTime;
	private Version startingVersion, updateVersion;
	private UpdateResult? result;
	private string logPath;
	private string errorText;

	/// <summary>
	/// Returns null when the id is empty or neither store holds a usable completion time.
	/// </summary>
	internal static LastUpdate Load(Guid applicationId)
	{
		if (applicationId == Guid.Empty)
			return null;

		// The key name comes from a resource format template with the application id inserted, so
		// both stores are looked up under the same relative path.
		string subKeyName = string.Format(CultureInfo.InvariantCulture, ResourceStrings.GetString("aye", 63222), applicationId);

		// MinValue marks "no time found" and is what the comparison below tests against.
		var machineCompletedTime = DateTime.MinValue;
		try
		{
			// Opened read-only; the outer catches cover a failure to open the key, and the inner
			// catches cover a failure to read or parse the value, so either way the time stays at
			// MinValue.
			using (var key = RegistryKeyWrapper.LocalMachine.OpenSubKey(subKeyName, false))
			{
				if (key != null)
				{
					try
					{
						string valueString = key.GetValue(ResourceStrings.GetString("cpai", 59436), null, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
						if (!string.IsNullOrEmpty(valueString))
							machineCompletedTime = XmlConvert.ToDateTime(valueString, XmlDateTimeSerializationMode.Utc);
					}
					catch (SecurityException) { }
					catch (IOException) { }
					catch (UnauthorizedAccessException) { }
					catch (ArgumentException) { }
					catch (FormatException) { }
					catch (OverflowException) { }
				}
			}
		}
		catch (SecurityException) { }
		catch (UnauthorizedAccessException) { }

		var userCompletedTime = DateTime.MinValue;
		try
		{
			using (RegistryKey key = Registry.CurrentUser.OpenSubKey(subKeyName))
			{
				if (key != null)
				{
					try
					{
						string valueString = key.GetValue(ResourceStrings.GetString("cpai", 59436), null, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
						if (!string.IsNullOrEmpty(valueString))
							userCompletedTime = XmlConvert.ToDateTime(valueString, XmlDateTimeSerializationMode.Utc);
					}
					catch (SecurityException) { }
					catch (IOException) { }
					catch (UnauthorizedAccessException) { }
					catch (ArgumentException) { }
					catch (FormatException) { }
					catch (OverflowException) { }
				}
			}
		}
		catch (SecurityException) { }
		catch (UnauthorizedAccessException) { }

		var lastUpdate = new LastUpdate(applicationId);
		// Example: with equal times in both stores the per-user record is used; with only the
		// per-machine time set (user time still MinValue) the per-machine branch runs; with
		// neither set the method returns null.
		if (userCompletedTime >= machineCompletedTime && userCompletedTime > DateTime.MinValue)
		{
			lastUpdate.completedTime = userCompletedTime;
			// The chosen store's key is opened again here because the key opened for the time
			// check has already been disposed.
			lastUpdate.ReadDetails(new StoreRoot(Registry.CurrentUser), subKeyName);
			return lastUpdate;
		}
		else if (machineCompletedTime > DateTime.MinValue)
		{
			lastUpdate.completedTime = machineCompletedTime;
			lastUpdate.ReadDetails(new StoreRoot(RegistryKeyWrapper.LocalMachine), subKeyName);
			return lastUpdate;
		}
		return null;
	}

	private LastUpdate(Guid applicationId) => this.applicationId = applicationId;

	/// <summary>
	/// A version string that fails to parse leaves its field null, and an unrecognised outcome
	/// value leaves the result null.
	/// </summary>
	private void ReadDetails(StoreRoot key, string keySubName)
	{
		using (var subkey = key.OpenKey(keySubName))
		{
			if (subkey != null)
			{
				try
				{
					string valueString = subkey.ReadValueWithOptions(ResourceStrings.GetString("cpcz", 58562), null, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
					if (!string.IsNullOrEmpty(valueString))
					{
						try { startingVersion = new Version(valueString); }
						catch (ArgumentException) { }
						catch (FormatException) { }
						catch (OverflowException) { }
					}
					valueString = subkey.ReadValueWithOptions(ResourceStrings.GetString("aye", 57809), null, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
					if (!string.IsNullOrEmpty(valueString))
					{
						try { updateVersion = new Version(valueString); }
						catch (ArgumentException) { }
						catch (FormatException) { }
						catch (OverflowException) { }
					}
					valueString = subkey.ReadValueWithOptions(ResourceStrings.GetString("cpam", 60673), string.Empty, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
					// A value that is not a string becomes null through the cast, so the coalesce
					// keeps logPath and errorText non-null.
					logPath = valueString ?? string.Empty;
					valueString = subkey.ReadValueWithOptions(ResourceStrings.GetString("cpbe", 62531), string.Empty, RegistryValueOptions.DoNotExpandEnvironmentNames) as string;
					errorText = valueString ?? string.Empty;
					// The outcome is matched against three resource strings and mapped to Success,
					// Failure or Cancellation.
					valueString = subkey.ReadValue(ResourceStrings.GetString("cpaz", 59836)) as string;
					if (valueString == ResourceStrings.GetString("cpbc", 60013))
						result = UpdateResult.Success;
					else if (valueString == ResourceStrings.GetString("cpbb", 60147))
						result = UpdateResult.Failure;
					else if (valueString == ResourceStrings.GetString("cpba", 59820))
						result = UpdateResult.Cancellation;
				}
				catch (SecurityException) { }
				catch (IOException) { }
				catch (UnauthorizedAccessException) { }
			}
		}
	}

	public Guid ApplicationId => applicationId;

	public DateTime CompletedTime => completedTime;

	public Version StartingVersion => startingVersion;

	public Version UpdateVersion => updateVersion;

	public UpdateResult? Result => result;

	public string LogPath => logPath;

	public string ErrorText => errorText;

	/// <summary>
	/// Holds an opened key of either kind and picks the matching GetValue overload by type test, so
	/// ReadDetails needs no knowledge of which store it reads.
	/// </summary>
	private class StoreKey : IDisposable
	{
		private IDisposable disposable;

		public StoreKey(RegistryKey key)
		{
			if (key == null)
				throw new ArgumentNullException(ResourceStrings.GetString("cpax", 60904));
			this.disposable = key;
		}

		public StoreKey(RegistryKeyWrapper store)
		{
			if (store == null)
				throw new ArgumentNullException(ResourceStrings.GetString("cpas", 59871));
			this.disposable = store;
		}

		public object ReadValue(string valueName)
		{
			if (disposable is RegistryKey rk)
				return rk.GetValue(valueName);
			else
				return ((RegistryKeyWrapper)disposable).GetValue(valueName);
		}

		public object ReadValueWithOptions(string valueName, object defaultValue, RegistryValueOptions options)
		{
			if (disposable is RegistryKey rk)
				return rk.GetValue(valueName, defaultValue, options);
			else
				return ((RegistryKeyWrapper)disposable).GetValue(valueName, defaultValue, options);
		}

		public void Dispose()
		{
			disposable.Dispose();
		}
	}

	/// <summary>
	/// The root counterpart of StoreKey; OpenKey opens the named subkey read-only on whichever root
	/// object it holds and wraps the result.
	/// </summary>
	private class StoreRoot
	{
		private object reg;

		public StoreRoot(RegistryKey key)
		{
			if (key == null)
				throw new ArgumentNullException(ResourceStrings.GetString("cpar", 61137));
			this.reg = key;
		}

		public StoreRoot(RegistryKeyWrapper store)
		{
			if (store == null)
				throw new ArgumentNullException(ResourceStrings.GetString("cpaq", 61633));
			this.reg = store;
		}

		public StoreKey OpenKey(string subKeyName)
		{
			if (reg is RegistryKey rk)
				return new StoreKey(rk.OpenSubKey(subKeyName));
			else
				return new StoreKey(((RegistryKeyWrapper)reg).OpenSubKey(subKeyName, false));
		}
	}
}
