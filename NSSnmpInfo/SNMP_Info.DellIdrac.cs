/*
 * Reads hardware sensor data from an iDRAC over SNMP in two ways: table walks that become lists of
 * power supply, temperature, fan and voltage objects, and single GETs that fetch one health status
 * value by row index. Each Discover method fills in a default timeout on the credential, walks one
 * subtree with WalkSubTree2 and hands the rows to the matching WalkTo parser. Each parser creates
 * one object per row of the index column and then fills other fields by matching the last OID
 * segment against that Index, so index rows must come earlier in the walk data than the columns
 * that refer to them. Every method catches all exceptions and then returns null instead of
 * throwing. The health getters wrap the GET result in an SNMP_Data carrying a Status flag and
 * StatusText.
 */
using System;
using System.Collections.Generic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using FG = PelbeVel;

namespace NSSnmpInfo
{
	public partial class SNMP_Info
	{
		/// <summary>
		/// Builds power supply entries from walked rows: column 2 creates an entry, columns 15, 14,
		/// 6 and 5 fill Name, InputWatts, OutputWatts and Status on the entry whose Index matches
		/// the row's last OID segment.
		/// </summary>
		public List<FG.Asset_HW_PowerSupply> WalkTo_HW_DelliDrac_PSU(List<FG.SNMP_Walk_Data> WalkData)
		{
			List<FG.Asset_HW_PowerSupply> result = default;
			List<FG.Asset_HW_PowerSupply> entries = new List<FG.Asset_HW_PowerSupply>();
			try
			{
				if (!Information.IsNothing(WalkData))
				{
					foreach (FG.SNMP_Walk_Data SNMPData in WalkData)
					{
						// Removes one leading dot so the prefix checks below match either form;
						// this rewrites OID on the caller's SNMP_Walk_Data object, not on a copy.
						if (SNMPData.OID.StartsWith("."))
							SNMPData.OID = Strings.Right(SNMPData.OID, checked(SNMPData.OID.Length - 1));
						// The last piece is the table row index used to find the entry; for
						// "1.3.6.1.4.1.674.10892.5.4.600.12.1.15.1.3" it is "3".
						string[] SNMPOIDPieces = Strings.Split(SNMPData.OID, ".");
						// Index comes from the row's value, not its OID; later columns find the
						// entry by OID suffix, so the two only line up when that value equals the
						// row's last segment.
						if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.2.1."))
						{
							FG.Asset_HW_PowerSupply entry = new FG.Asset_HW_PowerSupply();
							entry.Index = Conversions.ToInteger(SNMPData.Value);
							entries.Add(entry);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.15.1."))
						{
							// Subtracting one from Length picks the final segment, e.g. 3 from the
							// OID above, converted to long to compare with Index.
							long psu_Index = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							// Find returns null when no index row created this entry yet, so the
							// assignment below throws and the catch makes the whole call return
							// null.
							FG.Asset_HW_PowerSupply entry = entries.Find((FG.Asset_HW_PowerSupply c) => c.Index == psu_Index);
							entry.Name = SNMPData.Value.ToString();
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.14.1."))
						{
							long psu_Index = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_PowerSupply entry = entries.Find((FG.Asset_HW_PowerSupply c) => c.Index == psu_Index);
							entry.InputWatts = Conversions.ToLong(SNMPData.Value);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.6.1."))
						{
							long psuIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_PowerSupply entry = entries.Find((FG.Asset_HW_PowerSupply c) => c.Index == psuIndex);
							entry.OutputWatts = Conversions.ToLong(SNMPData.Value);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.5.1."))
						{
							long psu_Index = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_PowerSupply entry = entries.Find((FG.Asset_HW_PowerSupply c) => c.Index == psu_Index);
							entry.Status = Conversions.ToInteger(SNMPData.Value);
						}
					} // foreach


					// Returned even when no row matched any prefix, giving an empty list.
					result = entries;
					return result;
				}
				// Null WalkData yields an empty list rather than null, so callers see null only
				// after an exception.
				result = entries;
				return result;
			}
			catch (Exception ex)
			{
				// Sets and then clears the Visual Basic Err state, so the exception is swallowed;
				// result is still its default null here, discarding any entries already built.
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			return result;
		}

		/// <summary>
		/// Walks the temperature subtree and parses it with WalkTo_HW_Dell_iDrac_Temp; returns null
		/// when the walk gives no data or anything throws.
		/// </summary>
		public List<FG.Asset_HW_Temp> SNMP_HW_Discover_Dell_iDrac_Temp(string IPAddress, FG.DeviceCredential Cred)
		{
			List<FG.SNMP_Walk_Data> Data = null;
			List<FG.Asset_HW_Temp> result = default;
			try
			{
				// A zero timeout is replaced with 10000 on the caller's credential object, so the
				// change stays for later calls that reuse it.
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				// The subtree root is the parent of every column prefix that
				// WalkTo_HW_Dell_iDrac_Temp checks, so one walk returns all the rows the parser
				// needs.
				Data = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.700.20.1", Cred.Timeout, Cred.Port);

				// If it didnt come back with any data then dont bother with the next lot

				if (!Information.IsNothing(Data))
				{
					result = WalkTo_HW_Dell_iDrac_Temp(Data);
					return result;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				// Makes the failure result explicit; callers cannot tell a failed walk from a walk
				// that returned null.
				result = null;
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;

			}
			return result;
		}
		/// <summary>
		/// Builds temperature entries: column 2 creates an entry, then columns 8, 4, 6 and 5 set
		/// Name, Settings, Value and Status on the entry whose Index equals the row's last OID
		/// segment.
		/// </summary>
		public List<FG.Asset_HW_Temp> WalkTo_HW_Dell_iDrac_Temp(List<FG.SNMP_Walk_Data> WalkData)
		{
			// Declared once for the whole method and captured by each lambda; Find runs at once,
			// so each lookup sees the value just assigned.
			long TempIndex = default;

			List<FG.Asset_HW_Temp> result = default;
			List<FG.Asset_HW_Temp> entries = new List<FG.Asset_HW_Temp>();
			try
			{
				if (!Information.IsNothing(WalkData))
				{
					foreach (FG.SNMP_Walk_Data SNMPData in WalkData)
					{

						if (SNMPData.OID.StartsWith("."))
							SNMPData.OID = Strings.Right(SNMPData.OID, checked(SNMPData.OID.Length - 1));
						string[] SNMPOIDPieces = Strings.Split(SNMPData.OID, ".");

						// Same pattern as the power supply parser: Index is taken from the value
						// of the column 2 row.
						if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.2.1."))
						{
							FG.Asset_HW_Temp entry = new FG.Asset_HW_Temp();
							entry.Index = Conversions.ToInteger(SNMPData.Value);
							entries.Add(entry);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.8.1."))
						{
							// For an OID ending ".8.1.2" the index is 2, and the Name goes to the
							// entry created with Index 2.
							TempIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_Temp entry = entries.Find((FG.Asset_HW_Temp c) => c.Index == TempIndex);
							entry.Name = SNMPData.Value.ToString();

						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.4.1."))
						{
							// Settings and the columns below go through Conversions, so a
							// non-numeric value throws and the method returns null.
							TempIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_Temp entry = entries.Find((FG.Asset_HW_Temp c) => c.Index == TempIndex);
							entry.Settings = Conversions.ToInteger(SNMPData.Value);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.6.1."))
						{
							TempIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_Temp entry = entries.Find((FG.Asset_HW_Temp c) => c.Index == TempIndex);
							entry.Value = Conversions.ToInteger(SNMPData.Value);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.5.1."))
						{
							TempIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_Temp entry = entries.Find((FG.Asset_HW_Temp c) => c.Index == TempIndex);
							entry.Status = Conversions.ToInteger(SNMPData.Value);
						}

					} // foreach


					result = entries;
					return result;
				}
				result = entries;
				// Null input gives an empty list, not null.
				return result;
			}
			catch (Exception ex)
			{
				// Any failure, including a missing entry from Find, discards the partial list and
				// returns null.
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			return result;
		}


		/// <summary>
		/// Walks the fan subtree and parses it with WalkTo_HW_Dell_iDrac_FAN; null on no data or on
		/// any exception.
		/// </summary>
		public List<FG.Asset_HW_FAN> SNMP_HW_Discover_Dell_iDrac_FAN(string IPAddress, FG.DeviceCredential Cred)
		{
			List<FG.SNMP_Walk_Data> Data = null;
			List<FG.Asset_HW_FAN> result = default;
			try
			{
				// Same default as the other Discover methods, written back into Cred.
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				Data = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.700.12.1", Cred.Timeout, Cred.Port);

				// If it didnt come back with any data then dont bother with the next lot

				if (!Information.IsNothing(Data))
				{
					result = WalkTo_HW_Dell_iDrac_FAN(Data);
					return result;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = null;
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;

			}
			return result;
		}
		/// <summary>
		/// Builds fan entries: column 2 creates an entry, column 19 sets Name, column 6 sets Value
		/// as a long and column 5 sets Status, each matched by the last OID segment.
		/// </summary>
		public List<FG.Asset_HW_FAN> WalkTo_HW_Dell_iDrac_FAN(List<FG.SNMP_Walk_Data> WalkData)
		{
			long fanIndex = default;

			List<FG.Asset_HW_FAN> result = default;
			List<FG.Asset_HW_FAN> entries = new List<FG.Asset_HW_FAN>();
			try
			{
				if (!Information.IsNothing(WalkData))
				{
					foreach (FG.SNMP_Walk_Data SNMPData in WalkData)
					{

						if (SNMPData.OID.StartsWith("."))
							SNMPData.OID = Strings.Right(SNMPData.OID, checked(SNMPData.OID.Length - 1));
						string[] SNMPOIDPieces = Strings.Split(SNMPData.OID, ".");

						// Rows of other columns under the walked subtree fall through every branch
						// and are ignored.
						if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.12.1.2.1."))
						{
							FG.Asset_HW_FAN entry = new FG.Asset_HW_FAN();
							entry.Index = Conversions.ToInteger(SNMPData.Value);
							entries.Add(entry);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.12.1.19.1."))
						{
							fanIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							// Depends on the column 2 row for this fan having been seen earlier in
							// WalkData; otherwise entry is null and the call returns null.
							FG.Asset_HW_FAN entry = entries.Find((FG.Asset_HW_FAN c) => c.Index == fanIndex);
							entry.Name = SNMPData.Value.ToString();
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.12.1.6.1."))
						{
							fanIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_FAN entry = entries.Find((FG.Asset_HW_FAN c) => c.Index == fanIndex);
							entry.Value = Conversions.ToLong(SNMPData.Value);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.12.1.5.1."))
						{
							fanIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_FAN entry = entries.Find((FG.Asset_HW_FAN c) => c.Index == fanIndex);
							entry.Status = Conversions.ToInteger(SNMPData.Value);
						}

					} // foreach


					result = entries;
					return result;
				}
				result = entries;
				return result;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			return result;
		}

		/// <summary>
		/// Walks the voltage subtree and parses it with WalkTo_HW_Dell_iDrac_Voltage; unlike the
		/// other Discover methods it also writes the exception message to the console before
		/// returning null.
		/// </summary>
		public List<FG.Asset_HW_Voltage> SNMP_HW_Discover_Dell_iDrac_Voltage(string IPAddress, FG.DeviceCredential Cred)
		{
			List<FG.SNMP_Walk_Data> Data = null;
			List<FG.Asset_HW_Voltage> result = default;
			try
			{
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				// The walk uses the same credential fields as the temperature and fan walks,
				// including Port.
				Data = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.600.20.1", Cred.Timeout, Cred.Port);
				// If it didnt come back with any data then dont bother with the next lot

				if (!Information.IsNothing(Data))
				{
					result = WalkTo_HW_Dell_iDrac_Voltage(Data);
					return result;
				}

			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Console.WriteLine("Failed SNMP_HW_Discover_Dell_iDrac_Voltage " + ex.Message.ToString());
				result = null;
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;

			}
			return result;
		}
		/// <summary>
		/// Builds voltage entries: the column 2 prefix creates an entry, then columns 8, 6 and 5
		/// set Name, Value as a long and Status on the matching entry.
		/// </summary>
		public List<FG.Asset_HW_Voltage> WalkTo_HW_Dell_iDrac_Voltage(List<FG.SNMP_Walk_Data> WalkData)
		{
			long voltIndex = default;

			List<FG.Asset_HW_Voltage> result = default;
			List<FG.Asset_HW_Voltage> entries = new List<FG.Asset_HW_Voltage>();
			try
			{
				if (!Information.IsNothing(WalkData))
				{
					foreach (FG.SNMP_Walk_Data SNMPData in WalkData)
					{

						if (SNMPData.OID.StartsWith("."))
							SNMPData.OID = Strings.Right(SNMPData.OID, checked(SNMPData.OID.Length - 1));
						string[] SNMPOIDPieces = Strings.Split(SNMPData.OID, ".");

						// This prefix has no trailing dot, unlike the others in the file, so it
						// matches any OID that begins with this text.
						if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.20.1.2.1"))
						{
							FG.Asset_HW_Voltage entry = new FG.Asset_HW_Voltage();
							entry.Index = Conversions.ToInteger(SNMPData.Value);
							entries.Add(entry);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.20.1.8.1."))
						{
							voltIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_Voltage entry = entries.Find((FG.Asset_HW_Voltage c) => c.Index == voltIndex);
							entry.Name = SNMPData.Value.ToString();

						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.20.1.6.1."))
						{
							// Value is stored as a long, e.g. a row ending ".6.1.4" with value
							// 12000 sets Value 12000 on the entry with Index 4.
							voltIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_Voltage entry = entries.Find((FG.Asset_HW_Voltage c) => c.Index == voltIndex);
							entry.Value = Conversions.ToLong(SNMPData.Value);
						}
						else if (SNMPData.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.20.1.5.1."))
						{
							voltIndex = Conversions.ToLong(SNMPOIDPieces[checked(checked(SNMPOIDPieces.Length) - 1)]);
							FG.Asset_HW_Voltage entry = entries.Find((FG.Asset_HW_Voltage c) => c.Index == voltIndex);
							entry.Status = Conversions.ToInteger(SNMPData.Value);
						}

					} // foreach


					result = entries;
					return result;
				} else
                {
					// Logs and still returns an empty list, so null input is reported but not
					// treated as an error by the caller.
					Console.WriteLine("Failed WalkTo_Hw_Dell_iDrac_Voltage");

					result = entries;
					return result;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				// The console message is the only trace of the failure; the method still returns
				// null.
				Console.WriteLine("Failed WalkTo_Hw_Dell_iDrac_Voltage " + ex.Message.ToString());
				ProjectData.ClearProjectError();
			}
			return result;
		}


		#region B Methods To Get Health

		/// <summary>
		/// Fetches one CPU status value with a single GET; CPUIndex is appended verbatim to the
		/// column prefix, so "1" reads "1.3.6.1.4.1.674.10892.5.4.1100.30.1.5.1".
		/// </summary>
		public FG.SNMP_Data getSNMPHWH_Dell_iDrac_CPU(string IPAddress, FG.DeviceCredential Cred, string CPUIndex)
		{
			FG.SNMP_Data functionReturnValue = default;

			FG.SNMP_Data returnval;

			FG.SNMP_Walk_Data Data = null;
			try
			{
				// Same timeout default as the walks, again written into Cred.
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				// The GET passes no port, unlike WalkSubTree2 in the Discover methods.
				Data = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.1100.30.1.5." + CPUIndex, Cred.Timeout);

				// A null reply is turned into a Status false result with a message rather than a
				// null return.
				if (Data != null)
				{
					returnval = new FG.SNMP_Data();

					// DataType, Value and OID are copied from the reply, and StatusText is the
					// string "TRUE".
					returnval.Status = true;
					returnval.DataType = Data.DataType;
					returnval.Value = Data.Value;
					returnval.OID = Data.OID;
					returnval.StatusText = "TRUE";

					functionReturnValue = returnval;
				}
				else
				{
					returnval = new FG.SNMP_Data();
					returnval.Status = false;
					returnval.StatusText = "Failed to get Dell iDrac CPU Health";
					functionReturnValue = returnval;
				}
			}
			catch (Exception ex)
			{
				// An exception leaves functionReturnValue null, so callers must handle both a null
				// return and Status false.
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;
			}

			return functionReturnValue;
		}

		/// <summary>
		/// Memory status GET; the prefix already ends in ".1.", so MemIndex "5" reads
		/// "...1100.50.1.5.1.5".
		/// </summary>
		public FG.SNMP_Data getSNMPHWH_Dell_iDrac_Mem(string IPAddress, FG.DeviceCredential Cred, string MemIndex)
		{
			FG.SNMP_Data functionReturnValue = default;

			FG.SNMP_Data returnval;

			FG.SNMP_Walk_Data Data = null;
			try
			{
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				Data = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.1100.50.1.5.1." + MemIndex, Cred.Timeout);

				if (Data != null)
				{
					returnval = new FG.SNMP_Data();

					returnval.Status = true;
					returnval.DataType = Data.DataType;
					returnval.Value = Data.Value;
					returnval.OID = Data.OID;
					returnval.StatusText = "TRUE";

					functionReturnValue = returnval;
				}
				else
				{
					returnval = new FG.SNMP_Data();
					returnval.Status = false;
					returnval.StatusText = "Failed to get Dell iDrac Memory Health";
					functionReturnValue = returnval;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;
			}

			return functionReturnValue;
		}

		/// <summary>
		/// Disk status GET from a separate subtree that no walk in this class reads; DiskIndex is
		/// appended after the ".24." column.
		/// </summary>
		public FG.SNMP_Data getSNMPHWH_Dell_iDrac_Disk(string IPAddress, FG.DeviceCredential Cred, string DiskIndex)
		{
			FG.SNMP_Data functionReturnValue = default;

			FG.SNMP_Data returnval;

			FG.SNMP_Walk_Data Data = null;
			try
			{
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				Data = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.24." + DiskIndex, Cred.Timeout);

				if (Data != null)
				{
					returnval = new FG.SNMP_Data();

					returnval.Status = true;
					returnval.DataType = Data.DataType;
					returnval.Value = Data.Value;
					returnval.OID = Data.OID;
					returnval.StatusText = "TRUE";

					functionReturnValue = returnval;
				}
				else
				{
					returnval = new FG.SNMP_Data();
					returnval.Status = false;
					returnval.StatusText = "Failed to get Dell iDrac Disk Health";
					functionReturnValue = returnval;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;
			}

			return functionReturnValue;
		}

		/// <summary>
		/// Reads the same column 5 that WalkTo_HW_DelliDrac_PSU stores as Status, so PSUIndex is
		/// the row's last OID segment, the value the parser matches against Index.
		/// </summary>
		public FG.SNMP_Data getSNMPHWH_Dell_iDrac_PSU(string IPAddress, FG.DeviceCredential Cred, string PSUIndex)
		{
			FG.SNMP_Data functionReturnValue = default;

			FG.SNMP_Data returnval;

			FG.SNMP_Walk_Data Data = null;
			try
			{
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				Data = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.600.12.1.5.1." + PSUIndex, Cred.Timeout);

				if (Data != null)
				{
					returnval = new FG.SNMP_Data();

					returnval.Status = true;
					returnval.DataType = Data.DataType;
					returnval.Value = Data.Value;
					returnval.OID = Data.OID;
					returnval.StatusText = "TRUE";

					functionReturnValue = returnval;
				}
				else
				{
					returnval = new FG.SNMP_Data();
					returnval.Status = false;
					returnval.StatusText = "Failed to get Dell iDrac PSU Health";
					functionReturnValue = returnval;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;
			}

			return functionReturnValue;
		}

		/// <summary>
		/// Reads the same column 5 that the temperature walk stores as Status, for the single row
		/// named by TempIndex.
		/// </summary>
		public FG.SNMP_Data getSNMPHWH_Dell_iDrac_Temp(string IPAddress, FG.DeviceCredential Cred, string TempIndex)
		{
			FG.SNMP_Data functionReturnValue = default;

			FG.SNMP_Data returnval;

			FG.SNMP_Walk_Data Data = null;
			try
			{
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				Data = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.700.20.1.5.1." + TempIndex, Cred.Timeout);

				if (Data != null)
				{
					returnval = new FG.SNMP_Data();

					returnval.Status = true;
					returnval.DataType = Data.DataType;
					returnval.Value = Data.Value;
					returnval.OID = Data.OID;
					returnval.StatusText = "TRUE";

					functionReturnValue = returnval;
				}
				else
				{
					returnval = new FG.SNMP_Data();
					returnval.Status = false;
					returnval.StatusText = "Failed to get Dell iDrac Temp Health";
					functionReturnValue = returnval;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;
			}

			return functionReturnValue;
		}

		/// <summary>
		/// Fan status GET on column 5 of the fan table, the same column the fan walk stores as
		/// Status.
		/// </summary>
		public FG.SNMP_Data getSNMPHWH_Dell_iDrac_FAN(string IPAddress, FG.DeviceCredential Cred, string FanIndex)
		{
			FG.SNMP_Data functionReturnValue = default;

			FG.SNMP_Data returnval;

			FG.SNMP_Walk_Data Data = null;
			try
			{
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				Data = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.700.12.1.5.1." + FanIndex, Cred.Timeout);

				if (Data != null)
				{
					returnval = new FG.SNMP_Data();

					returnval.Status = true;
					returnval.DataType = Data.DataType;
					returnval.Value = Data.Value;
					returnval.OID = Data.OID;
					// Only the fan and voltage getters set DataLoss; the others leave it at the
					// SNMP_Data default.
					returnval.DataLoss = 0;
					returnval.StatusText = "TRUE";

					functionReturnValue = returnval;
				}
				else
				{
					returnval = new FG.SNMP_Data();
					returnval.Status = false;
					returnval.StatusText = "Failed to get Dell iDrac FAN Health";
					functionReturnValue = returnval;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;
			}

			return functionReturnValue;
		}

		/// <summary>
		/// Voltage status GET on column 5 of the voltage table; the result shape matches the other
		/// getters, with DataLoss also set to 0.
		/// </summary>
		public FG.SNMP_Data getSNMPHWH_Dell_iDrac_Voltage(string IPAddress, FG.DeviceCredential Cred, string VoltageIndex)
		{
			FG.SNMP_Data functionReturnValue = default;

			FG.SNMP_Data returnval;

			FG.SNMP_Walk_Data Data = null;
			try
			{
				if (Cred.Timeout == 0) Cred.Timeout = 10000;
				Data = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.600.20.1.5.1." + VoltageIndex, Cred.Timeout);

				if (Data != null)
				{
					returnval = new FG.SNMP_Data();

					returnval.Status = true;
					returnval.DataType = Data.DataType;
					returnval.Value = Data.Value;
					returnval.OID = Data.OID;
					returnval.DataLoss = 0;
					returnval.StatusText = "TRUE";

					functionReturnValue = returnval;
				}
				else
				{
					returnval = new FG.SNMP_Data();
					returnval.Status = false;
					returnval.StatusText = "Failed to get Dell iDrac Voltage Health";
					functionReturnValue = returnval;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				ProjectData.ClearProjectError();
			}
			finally
			{
				Data = null;
			}

			return functionReturnValue;
		}

		#endregion


	}
}
