using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Web;
using ConnectWise.System.Wrappers.Win32;
using MeldeLix.Constants;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;

[StandardModule]
internal sealed class RegistryHelper
{
	/// <summary>
	/// Tries to delete the specified registry key or value.
	/// </summary>
	/// <param name="subPath">The registry path to delete the subkey or value from.</param>
	/// <param name="errorCode">Reset to zero once the key has been opened.</param>
	/// <returns>A status text.</returns>
	internal static string DeleteRegistryEntry(string subPath, [Optional, DefaultParameterValue(0)] ref int errorCode)
	{
		CompatibilityGate.dre();
		string result;
		// parts[1] exists whenever the key opened, because OpenRegistryKey throws a
		// RegistryException for a path without the separator.
		string[] parts = Strings.Split(subPath, StringTable.fvm(3238), -1, CompareMethod.Binary);
		try
		{
			using (RegistryKey registryKey = RegistryHelper.OpenRegistryKey(subPath, RegistryHelper.RegistryAccessMode.Writable))
			{
				if (registryKey != null)
				{
					// Errors from the delete itself are swallowed, so the success text below is
					// returned even if nothing was removed.
					try
					{
						if (parts[1].EndsWith(StringTable.fvm(5529)))
						{
							// Only a path ending in this marker is treated as a subkey. Its
							// existence is checked first because DeleteSubKeyTree throws for a
							// missing subkey. The handle is closed before the tree is deleted.
							using (RegistryKey subKey = registryKey.OpenSubKey(HttpUtility.UrlDecode(parts[1].TrimEnd(new char[]
							{
								'\\'
							}))))
							{
								if (subKey != null)
								{
									subKey.Close();
									registryKey.DeleteSubKeyTree(HttpUtility.UrlDecode(parts[1].TrimEnd(new char[]
									{
										'\\'
									})));
								}
							}
						}
						else
						{
							registryKey.DeleteValue(parts[1], false);
						}
					}
					catch (Exception projectError)
					{
						ProjectData.SetProjectError(projectError);
						ProjectData.ClearProjectError();
					}
					registryKey.Close();
					// errorCode is reset only when the key was opened. On any failure it keeps the
					// caller's value.
					errorCode = 0;
					result = StringTable.fvm(4771);
				}
				else
				{
					result = StringTable.fvm(174515);
				}
			}
		}
		catch (RegistryHelper.RegistryException ex)
		{
			ProjectData.SetProjectError(ex);
			result = ex.Detail;
			ProjectData.ClearProjectError();
		}
		catch (Exception ex)
		{
			ProjectData.SetProjectError(ex);
			result = StringTable.fvm(3218);
			ProjectData.ClearProjectError();
		}
		CompatibilityGate.drf();
		return result;
	}

	internal static string SetRegistryValue(string subPath, [Optional, DefaultParameterValue(0)] ref int errorCode)
	{
		CompatibilityGate.dre();
		string text = StringTable.fvm(3218);
		try
		{
			using (RegistryKey registryKey = RegistryHelper.OpenRegistryKey(subPath, RegistryHelper.RegistryAccessMode.CreateOrWrite))
			{
				// Needs two separators. With only one, parts[2] throws, and the general catch logs
				// it and returns the failure text.
				string[] parts = Strings.Split(subPath, StringTable.fvm(3238), -1, CompareMethod.Binary);
				if (registryKey != null)
				{
					string data = HttpUtility.UrlDecode(parts[2]);
					string valueName = HttpUtility.UrlDecode(parts[1]);
					// Whitespace-only data skips the alias mapping and any type prefix, and the
					// decoded data is written as a plain string under the name as given.
					if (parts[2].Trim().Length > 0)
					{
						// Each of these three names is mapped to the empty name, which addresses
						// the key's default value.
						if (Operators.CompareString(valueName.ToLower(), StringTable.fvm(202821), false) == 0 || Operators.CompareString(valueName, StringTable.fvm(6416), false) == 0 || Operators.CompareString(valueName, StringTable.fvm(202831), false) == 0)
						{
							valueName = "";
						}
						// The alias mapping happens before this call, so an alias reaches it as
						// the empty string.
						valueName = SettingsStore.epc(valueName);
						if (data.StartsWith(StringTable.fvm(202865)))
						{
							// The type code is the single character at index 4 and the data starts
							// at index 5. Data shorter than five characters throws here, and the
							// general catch logs it and returns the failure text.
							string typeCode = data.Substring(4, 1);
							data = data.Substring(5);
							if (Operators.CompareString(typeCode, StringTable.fvm(29269), false) != 0 && Operators.CompareString(typeCode, StringTable.fvm(202868), false) != 0)
							{
								// A type code matching none of the branches writes nothing and
								// leaves the failure text set at the start.
								if (Operators.CompareString(typeCode, StringTable.fvm(144692), false) == 0)
								{
									string[] lines = data.Split(new char[]
									{
										','
									});
									registryKey.SetValue(valueName, lines, RegistryValueKind.MultiString);
									text = StringTable.fvm(4771);
								}
								else if (Operators.CompareString(typeCode, StringTable.fvm(202870), false) == 0)
								{
									registryKey.SetValue(valueName, data, RegistryValueKind.ExpandString);
									text = StringTable.fvm(4771);
								}
								else if (Operators.CompareString(typeCode, StringTable.fvm(144807), false) == 0)
								{
									if (data.IndexOf(',') > -1)
									{
										// Leading and trailing commas are trimmed and empty parts
										// are skipped below, so ",A,,B," yields two bytes.
										string[] hexBytes = data.Trim().Trim(new char[]
										{
											','
										}).Split(new char[]
										{
											','
										});
										List<byte> list = new List<byte>();
										foreach (string hexByte in hexBytes)
										{
											if (Operators.CompareString(hexByte.Trim(), "", false) != 0)
											{
												// The cast to byte keeps only the low 8 bits, e.g. a
												// parsed 511 is stored as 255. A part that does not
												// parse throws, so no value is written.
												list.Add((byte)Conversions.ToInteger(StringTable.fvm(842) + hexByte));
											}
										}
										registryKey.SetValue(valueName, list.ToArray(), RegistryValueKind.Binary);
										text = StringTable.fvm(4771);
									}
									else if (Versioned.IsNumeric(StringTable.fvm(842) + data))
									{
										// Without a comma, a single byte is expected. ToByte
										// throws above 255, which ends in the general catch.
										byte[] singleByte = new byte[]
										{
											Conversions.ToByte(StringTable.fvm(842) + data)
										};
										registryKey.SetValue(valueName, singleByte, RegistryValueKind.Binary);
										text = StringTable.fvm(4771);
									}
									else
									{
										text = StringTable.fvm(3218);
									}
								}
							}
							else
							{
								if (!Versioned.IsNumeric(data))
								{
									data = StringTable.fvm(842) + data;
								}
								data = SettingsStore.epc(data);
								ulong number = Conversions.ToULong(data);
								if (Operators.CompareString(typeCode, StringTable.fvm(29269), false) == 0 && number <= 4294967295UL)
								{
									// Reinterprets the unsigned number's bits as a signed int so
									// values above int.MaxValue still fit a DWORD, e.g. 4294967295
									// is stored as -1, which is the bit pattern 0xFFFFFFFF.
									int dwordValue = BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToUInt32(number)), 0);
									registryKey.SetValue(valueName, dwordValue, RegistryValueKind.DWord);
									text = StringTable.fvm(4771);
								}
								else
								{
									// Reached either for the QWORD type code or for a DWORD type
									// code whose number exceeds 4294967295, so such a value is
									// written as a QWORD. The bits are reinterpreted, e.g.
									// 18446744073709551615 is stored as -1.
									long qwordValue = BitConverter.ToInt64(BitConverter.GetBytes(number), 0);
									registryKey.SetValue(valueName, qwordValue, RegistryValueKind.QWord);
									text = StringTable.fvm(4771);
								}
							}
						}
						else
						{
							registryKey.SetValue(valueName, data, RegistryValueKind.String);
							text = StringTable.fvm(4771);
						}
					}
					else
					{
						registryKey.SetValue(valueName, data, RegistryValueKind.String);
						text = StringTable.fvm(4771);
					}
					registryKey.Close();
					errorCode = 0;
				}
				else
				{
					text = StringTable.fvm(174515);
				}
			}
		}
		catch (RegistryHelper.RegistryException ex)
		{
			ProjectData.SetProjectError(ex);
			text = ex.Detail;
			ProjectData.ClearProjectError();
		}
		catch (Exception ex)
		{
			ProjectData.SetProjectError(ex);
			ErrorLogger.dxm(4, 1, StringTable.fvm(202872) + ex.Message);
			text = StringTable.fvm(3218);
			ProjectData.ClearProjectError();
		}
		CompatibilityGate.drf();
		return text;
	}

	/// <summary>
	/// Gets the value from the specified registry path.
	/// </summary>
	/// <param name="subPath">The full registry path to the subkey or value.</param>
	/// <returns>The string value of the specified registry path.</returns>
	internal static string GetRegistryValue(string subPath, [Optional, DefaultParameterValue(0)] ref int errorCode, [Optional, DefaultParameterValue(false)] ref bool found)
	{
		CompatibilityGate.dre();
		string text = StringTable.fvm(175462);
		try
		{
			using (RegistryKey registryKey = RegistryHelper.OpenRegistryKey(subPath, RegistryHelper.RegistryAccessMode.ReadOnly))
			{
				if (registryKey != null)
				{
					string valueName = HttpUtility.UrlDecode(Strings.Split(subPath, StringTable.fvm(3238), -1, CompareMethod.Binary)[1]);
					if (Operators.CompareString(valueName.ToLower(), StringTable.fvm(202821), false) == 0 || Operators.CompareString(valueName, StringTable.fvm(6416), false) == 0 || Operators.CompareString(valueName, StringTable.fvm(202831), false) == 0)
					{
						valueName = "";
					}
					// A missing value gets a separate text depending on whether the default value
					// or a named value was asked for.
					if (registryKey.GetValue(valueName) == null)
					{
						if (Operators.CompareString(valueName, "", false) == 0)
						{
							text = StringTable.fvm(202769);
						}
						else
						{
							text = StringTable.fvm(202778);
						}
					}
					else
					{
						RegistryValueKind valueKind = registryKey.GetValueKind(valueName);
						if (valueKind != RegistryValueKind.MultiString)
						{
							if (valueKind != RegistryValueKind.Binary)
							{
								if (valueKind != RegistryValueKind.DWord)
								{
									if (valueKind != RegistryValueKind.QWord)
									{
										text = Conversions.ToString(registryKey.GetValue(valueName));
									}
									else
									{
										// Same reinterpretation for 64 bits: a stored -1 is
										// returned as 18446744073709551615.
										ulong number = BitConverter.ToUInt64(BitConverter.GetBytes((long)registryKey.GetValue(valueName)), 0);
										text = number.ToString();
									}
								}
								else
								{
									// Reverses the signed storage used on write, so a stored -1 is
									// returned as 4294967295.
									uint number = BitConverter.ToUInt32(BitConverter.GetBytes((int)registryKey.GetValue(valueName)), 0);
									text = number.ToString();
								}
							}
							else
							{
								byte[] bytes = (byte[])registryKey.GetValue(valueName);
								text = "";
								foreach (byte value in bytes)
								{
									// Conversion.Hex adds no leading zero, so byte 0x0A appears as
									// "A".
									text = text + Conversion.Hex(value) + StringTable.fvm(669);
								}
								text = text.TrimEnd(new char[]
								{
									','
								});
							}
						}
						else
						{
							text = Strings.Join((string[])registryKey.GetValue(valueName), StringTable.fvm(669));
						}
						registryKey.Close();
						// found is set only when the value exists. On the early return and on
						// errors it keeps the caller's value.
						found = true;
					}
					errorCode = 0;
				}
				else
				{
					return StringTable.fvm(174515);
				}
			}
		}
		catch (RegistryHelper.RegistryException ex)
		{
			ProjectData.SetProjectError(ex);
			text = ex.Detail;
			// Maps the detail OpenRegistryKey gives for a path without a separator to this
			// method's own text.
			if (Operators.CompareString(text, StringTable.fvm(14585), false) == 0)
			{
				text = StringTable.fvm(202762);
			}
			ProjectData.ClearProjectError();
		}
		catch (Exception ex)
		{
			ProjectData.SetProjectError(ex);
			ErrorLogger.dxm(4, 1, string.Format(StringTable.fvm(202814), subPath, ex.Message));
			text = StringTable.fvm(175462);
			ProjectData.ClearProjectError();
		}
		CompatibilityGate.drf();
		return text;
	}

	internal static string ExportRegistryKey(string subPath, [Optional, DefaultParameterValue(0)] int depth, [Optional, DefaultParameterValue(0)] ref int errorCode)
	{
		CompatibilityGate.dre();
		RegistryKey registryKey = null;
		StringBuilder output = new StringBuilder(1000);
		try
		{
			// A path shorter than four characters throws here, and the catch logs it and returns
			// an empty export.
			string hive = subPath.Substring(0, 4).ToUpper();
			if (Operators.CompareString(hive, StringTable.fvm(598), false) == 0)
			{
				registryKey = Registry.LocalMachine;
			}
			else if (Operators.CompareString(hive, StringTable.fvm(677), false) == 0)
			{
				registryKey = Registry.Users;
				string[] userKeyNames = registryKey.GetSubKeyNames();
				foreach (string userKeyName in userKeyNames)
				{
					// Only subkey names longer than 15 characters are checked. The first whose
					// subkey has either value differing from the default is chosen.
					if (userKeyName.Length > 15)
					{
						registryKey = Registry.Users.OpenSubKey(userKeyName + StringTable.fvm(18663));
						if (registryKey != null)
						{
							if (Operators.CompareString(registryKey.GetValue(StringTable.fvm(18589), StringTable.fvm(5603)).ToString(), StringTable.fvm(5603), false) != 0 || Operators.CompareString(registryKey.GetValue(StringTable.fvm(18564), StringTable.fvm(5603)).ToString(), StringTable.fvm(5603), false) != 0)
							{
								registryKey.Close();
								registryKey = Registry.Users.OpenSubKey(userKeyName);
								break;
							}
							registryKey.Close();
						}
					}
				}
			}
			else if (Operators.CompareString(hive, StringTable.fvm(656), false) == 0)
			{
				registryKey = Registry.Users;
			}
			if (registryKey != null)
			{
				if (subPath.Length > 5)
				{
					registryKey = registryKey.OpenSubKey(subPath.Substring(5));
				}
				if (registryKey != null)
				{
					using (registryKey)
					{
						if (registryKey.ValueCount > 0)
						{
							string[] valueNames = registryKey.GetValueNames();
							foreach (string valueName in valueNames)
							{
								try
								{
									modEnums.RegistryTypes registryType;
									// byte[] means binary. Any other array is cast to string[],
									// and a failed cast only skips this value through the catch
									// below.
									if (Information.IsArray(registryKey.GetValue(valueName)))
									{
										if (registryKey.GetValue(valueName) is byte[])
										{
											registryType = modEnums.RegistryTypes.Binary;
											byte[] bytes = (byte[])registryKey.GetValue(valueName);
											output.AppendFormat(StringTable.fvm(202797), HttpUtility.UrlEncode(valueName), (int)registryType);
											foreach (byte value in bytes)
											{
												// Pads each byte to two hex digits. Hex(10) is "A",
												// so one character of padding is taken, and bytes of
												// 0x10 and above get none.
												output.AppendFormat(StringTable.fvm(203231), StringTable.fvm(613).Substring(0, 2 - Conversion.Hex(value).Length), Conversion.Hex(value));
											}
											output.Append(StringTable.fvm(203207));
										}
										else
										{
											registryType = modEnums.RegistryTypes.MultiString;
											string[] lines = (string[])registryKey.GetValue(valueName);
											output.AppendFormat(StringTable.fvm(202797), HttpUtility.UrlEncode(valueName), (int)registryType);
											output.Append(HttpUtility.UrlEncode(Strings.Join(lines, StringTable.fvm(6416))));
											output.Append(StringTable.fvm(203207));
										}
									}
									else
									{
										string data;
										switch (registryKey.GetValueKind(valueName))
										{
										case RegistryValueKind.DWord:
											registryType = modEnums.RegistryTypes.DWord;
											data = BitConverter.ToUInt32(BitConverter.GetBytes((int)registryKey.GetValue(valueName)), 0).ToString();
											break;
										case RegistryValueKind.QWord:
											registryType = modEnums.RegistryTypes.QWord;
											data = BitConverter.ToUInt64(BitConverter.GetBytes((long)registryKey.GetValue(valueName)), 0).ToString();
											break;
										default:
											registryType = modEnums.RegistryTypes.String;
											data = Conversions.ToString(registryKey.GetValue(valueName));
											break;
										}
										output.AppendFormat(StringTable.fvm(203213), HttpUtility.UrlEncode(valueName), (int)registryType, HttpUtility.UrlEncode(data));
									}
								}
								catch (Exception valueError)
								{
									ProjectData.SetProjectError(valueError);
									ProjectData.ClearProjectError();
								}
							}
						}
						if (registryKey.SubKeyCount > 0)
						{
							string[] subKeyNames = registryKey.GetSubKeyNames();
							foreach (string subKeyName in subKeyNames)
							{
								try
								{
									output.AppendFormat(StringTable.fvm(203239), HttpUtility.UrlEncode(subKeyName));
									// depth 0 lists only the direct subkey names. Each level of
									// depth adds one level of nested export, and the child's error
									// code is discarded.
									if (depth > 0)
									{
										int childErrorCode = 0;
										output.AppendFormat(StringTable.fvm(203153), RegistryHelper.ExportRegistryKey(string.Format(StringTable.fvm(22430), subPath, subKeyName), depth - 1, ref childErrorCode));
									}
								}
								catch (Exception subKeyError)
								{
									ProjectData.SetProjectError(subKeyError);
									ProjectData.ClearProjectError();
								}
							}
						}
						registryKey.Close();
					}
				}
			}
			// Clearing the reference stops the check after the catch from closing a key the using
			// block already disposed. That check closes a key only when an exception came before
			// the using block.
			registryKey = null;
			errorCode = 0;
		}
		catch (Exception ex)
		{
			ProjectData.SetProjectError(ex);
			ErrorLogger.dxm(4, 1, StringTable.fvm(203167) + ex.Message);
			ProjectData.ClearProjectError();
		}
		if (registryKey != null)
		{
			registryKey.Close();
		}
		CompatibilityGate.drf();
		return output.ToString();
	}

	/// <summary>
	/// Opens the registry key named by the path with the requested access.
	/// </summary>
	/// <param name="subPath">The full registry path to the subkey or value.</param>
	/// <returns>The opened key, or null if it does not exist.</returns>
	public static RegistryKey OpenRegistryKey(string subPath, RegistryHelper.RegistryAccessMode mode = RegistryHelper.RegistryAccessMode.ReadOnly)
	{
		RegistryKey registryKey = null;
		if (!SettingsStore.gdj && !CompatibilityGate.drc)
		{
			subPath = subPath.Replace(StringTable.fvm(203142), "").Replace(StringTable.fvm(203189), "").Replace(StringTable.fvm(203168), "").Replace(StringTable.fvm(203183), "").Replace(StringTable.fvm(203098), "");
		}
		string[] parts = Strings.Split(subPath, StringTable.fvm(3238), -1, CompareMethod.Binary);
		// The separator must appear after position 0. Otherwise the RegistryException detail tells
		// callers the path is malformed.
		if (subPath.IndexOf(StringTable.fvm(3238)) > 0)
		{
			// A first part shorter than four characters throws ArgumentOutOfRangeException rather
			// than RegistryException, so callers' general catch handles it.
			string hive = parts[0].Substring(0, 4).ToUpper();
			if (Operators.CompareString(hive, StringTable.fvm(598), false) == 0)
			{
				registryKey = Registry.LocalMachine;
			}
			else if (Operators.CompareString(hive, StringTable.fvm(677), false) == 0)
			{
				registryKey = Registry.Users;
				string[] userKeyNames = registryKey.GetSubKeyNames();
				foreach (string userKeyName in userKeyNames)
				{
					if (userKeyName.Length > 15)
					{
						registryKey = Registry.Users.OpenSubKey(userKeyName + StringTable.fvm(18663));
						if (registryKey != null)
						{
							if (Operators.CompareString(registryKey.GetValue(StringTable.fvm(18589), StringTable.fvm(5603)).ToString(), StringTable.fvm(5603), false) != 0 || Operators.CompareString(registryKey.GetValue(StringTable.fvm(18564), StringTable.fvm(5603)).ToString(), StringTable.fvm(5603), false) != 0)
							{
								registryKey.Close();
								// The selected user root is opened writable whatever the requested
								// mode is.
								registryKey = Registry.Users.OpenSubKey(userKeyName, true);
								break;
							}
						}
					}
				}
			}
			else if (Operators.CompareString(hive, StringTable.fvm(203081), false) == 0)
			{
				registryKey = Registry.CurrentUser;
			}
			else if (Operators.CompareString(hive, StringTable.fvm(656), false) == 0)
			{
				registryKey = Registry.Users;
			}
			else
			{
				throw new RegistryHelper.RegistryException(StringTable.fvm(203084));
			}
		}
		else
		{
			throw new RegistryHelper.RegistryException(StringTable.fvm(14585));
		}
		// With five or fewer characters, the hive root itself is returned. Otherwise the part is
		// decoded first and everything from index 5 on names the subkey.
		if (parts[0].Length > 5)
		{
			switch (mode)
			{
			case RegistryHelper.RegistryAccessMode.Writable:
				registryKey = registryKey.OpenSubKey(HttpUtility.UrlDecode(parts[0]).Substring(5), true);
				break;
			case RegistryHelper.RegistryAccessMode.ReadOnly:
				registryKey = registryKey.OpenSubKey(HttpUtility.UrlDecode(parts[0]).Substring(5), false);
				break;
			case RegistryHelper.RegistryAccessMode.CreateOrWrite:
				// CreateOrWrite creates missing keys. The other modes return null for a missing
				// key, which callers report with their own text.
				registryKey = registryKey.CreateSubKey(HttpUtility.UrlDecode(parts[0]).Substring(5));
				break;
			}
		}
		return registryKey;
	}

	public static bool EnsureRegistryKey(string subPath)
	{
		// A null path throws here. Blank text returns false.
		if (string.IsNullOrEmpty(subPath.Trim()))
		{
			return false;
		}
		string[] parts = subPath.Split(new char[]
		{
			'\\'
		});
		// The whole first segment must equal one of the four hive names. A hive alone returns true
		// without touching the registry.
		string hive = parts[0].ToUpperInvariant();
		if (Operators.CompareString(hive, StringTable.fvm(598), false) != 0 && Operators.CompareString(hive, StringTable.fvm(677), false) != 0 && Operators.CompareString(hive, StringTable.fvm(203081), false) != 0 && Operators.CompareString(hive, StringTable.fvm(656), false) != 0)
		{
			return false;
		}
		if (parts.Length == 1)
		{
			return true;
		}
		using (RegistryKey registryKey = RegistryHelper.OpenRegistryKey(hive + StringTable.fvm(3238), RegistryHelper.RegistryAccessMode.ReadOnly))
		{
			try
			{
				StringBuilder stringBuilder = new StringBuilder();
				int last = parts.Length - 1;
				// Builds the path one segment at a time and creates each prefix. CreateSubKey
				// opens keys that already exist, so repeated calls are harmless.
				for (int i = 1; i <= last; i++)
				{
					if (stringBuilder.Length > 0)
					{
						stringBuilder.Append(StringTable.fvm(5529));
					}
					stringBuilder.Append(parts[i]);
					registryKey.CreateSubKey(stringBuilder.ToString());
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ErrorLogger.dxm(4, 1, StringTable.fvm(203134) + ex.Message);
				ProjectData.ClearProjectError();
				return false;
			}
		}
		return true;
	}

	public static DateTime GetLastWriteTime(IRegistryKeyWrapper key)
	{
		try
		{
			// The key's native handle comes from a non-public field read by reflection, because
			// RegQueryInfoKey needs the raw handle.
			SafeHandle safeHandle = (SafeHandle)typeof(RegistryKey).GetField(StringTable.fvm(203030), BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.GetField).GetValue(key.RegistryKeyInstance);
			StringBuilder keyClass = null;
			uint classSize;
			uint cSubKeys;
			uint lpcbMaxSubKeyLen;
			uint lpcbMaxClassLen;
			uint cValues;
			uint lpcbMaxValueNameLen;
			uint lpcbMaxValueLen;
			uint lpcbSecurityDescriptor;
			long lastWriteTime;
			// Zero means success. On any other result, or an exception, DateTime.MinValue is
			// returned as the "unknown" marker.
			if (RegistryHelper.RegQueryInfoKey(safeHandle, out keyClass, out classSize, 0u, out cSubKeys, out lpcbMaxSubKeyLen, out lpcbMaxClassLen, out cValues, out lpcbMaxValueNameLen, out lpcbMaxValueLen, out lpcbSecurityDescriptor, out lastWriteTime) == 0)
			{
				// FILETIME counts 100-nanosecond intervals since 1601. FromFileTime converts it to
				// local time.
				return DateTime.FromFileTime(lastWriteTime);
			}
		}
		catch (Exception ex)
		{
			ProjectData.SetProjectError(ex);
			ErrorLogger.dxa(StringTable.fvm(203037) + ex.Message, false, false);
			ProjectData.ClearProjectError();
		}
		return DateTime.MinValue;
	}

	[DllImport("advapi32.dll", CharSet = CharSet.Unicode, EntryPoint = "RegQueryInfoKeyW")]
	private static extern int RegQueryInfoKey(SafeHandle hkey, out StringBuilder key_class, out uint class_size, uint reserved, out uint cSubKeys, out uint lpcbMaxSubKeyLen, out uint lpcbMaxClassLen, out uint cValues, out uint lpcbMaxValueNameLen, out uint lpcbMaxValueLen, out uint lpcbSecurityDescriptor, out long lpftLastWriteTime);

	/// <summary>
	/// Detail carries the status text that callers return in place of their generic failure text.
	/// </summary>
	public class RegistryException : ArgumentException
	{
		public string Detail;

		public RegistryException(string detail = "")
		{
			Detail = detail;
		}
	}

	/// <summary>
	/// ReadOnly is 0 and is the default mode of OpenRegistryKey.
	/// </summary>
	public enum RegistryAccessMode
	{
		ReadOnly,
		CreateOrWrite,
		Writable
	}
}
