/*
 * Reads CPU utilization and memory figures from a device over SNMP and wraps each reading in an
 * SNMP_Data with a status flag and status text. The CPU method does a single get and copies the
 * returned value as it is. The memory method asks for two OIDs in one call, then works out total,
 * used and free byte counts. Both methods catch any exception and return a failed result that
 * carries the exception message, so they do not throw.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;
namespace NSSnmpInfo
{

	public partial class SNMP_Info
	{


		public PelbeVel.SNMP_Data getSNMPNetscaler_CPU(string IPAddress, PelbeVel.DeviceCredential Cred)
		{
			
			try
			{
				// A zero timeout is replaced on Cred with a 10000 default before the get is
				// issued.
				if (Cred.Timeout == 0)
					Cred.Timeout = 10000;;
				//-->> get Netscaler CPU Utilization
				PelbeVel.SNMP_Walk_Data WalkData = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.5951.4.1.1.41.1.0", Cred.Timeout);
				if (Microsoft.VisualBasic.Information.IsNothing(WalkData) == false)
				{
					return new PelbeVel.SNMP_Data()
					{
						Status = true,
						DataType = WalkData.DataType,
						Value = RuntimeHelpers.GetObjectValue(WalkData.Value),
						OID = WalkData.OID,
						StatusText = "TRUE"
					};
				}
				else
				{
					return new PelbeVel.SNMP_Data()
					{
						Status = false,
						StatusText = "Failed to get Netscaler CPU Utilization"
					};
				}
			}
			catch (Exception ex)
			{
				// SetProjectError and ClearProjectError bracket the handler, so the Visual Basic
				// error state is reset before the failure is returned.
				ProjectData.SetProjectError(ex);
				{
					PelbeVel.SNMP_Data failure = new PelbeVel.SNMP_Data();
					failure.Status = false;
					failure.StatusText = "Failed to get Netscaler CPU Utilization : " + ex.Message.ToString();
					ProjectData.ClearProjectError();
					return failure;
				}
			}
		} // End Function getSNMPNetscaler_CPU

		public PelbeVel.SNMP_Data getSNMPNetscaler_Memory(string IPAddress, PelbeVel.DeviceCredential Cred)
		{
			var TempsOID = new ArrayList();
			var Memory = new PelbeVel.SNMP_Data();
			var MemoryData = new ArrayList();
			long MemorySize = 0, TmpSize;
			int Blocks = 0;
			try
			{
				// A zero timeout defaults to 5000 here, half of the CPU query's default.
				if (Cred.Timeout == 0)
					Cred.Timeout = 5000;;
				//-->> get Netscaler Memory Size
				var MemorySizeOID = new PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.5951.4.1.1.41.4.0", PelbeVel.SNMP_DataType.SNMPOctetString, null);
				TempsOID.Add(MemorySizeOID); //-->> get Netscaler Memory Usage
				var MemoryUsageOID = new PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.5951.4.1.1.41.2.0", PelbeVel.SNMP_DataType.SNMPOctetString, null);
				TempsOID.Add(MemoryUsageOID);

				var WalkData = SNMPGetArrayToWalkData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, TempsOID, Cred.Timeout, 3, 161);
				if (Microsoft.VisualBasic.Information.IsNothing(WalkData) == false)
				{
					foreach (PelbeVel.SNMP_Walk_Data wData in WalkData)
					{
						 // A null OID becomes "" and matches no case, so unexpected OIDs are
						 // ignored and leave their totals at 0.
						 switch (wData.OID ?? "")
						{
							case "1.3.6.1.4.1.5951.4.1.1.41.4.0":
								{
									// The size reading is scaled by 1,000,000, so 2048 becomes
									// 2,048,000,000.
									MemorySize = Conversions.ToInteger(wData.Value.ToString());
									MemorySize = checked(MemorySize * 1000000L);
									break;
								}
							case "1.3.6.1.4.1.5951.4.1.1.41.2.0":
								{
									Blocks = Conversions.ToInteger(wData.Value.ToString());
									break;
								}
						}
					}
					// Usage is treated as a percentage of size: 2,048,000,000 / 100 = 20,480,000,
					// times a usage of 25 gives 512,000,000 used.
					TmpSize = checked((int) Math.Round(MemorySize / (double) 100));
					TmpSize = checked(TmpSize * Blocks);

					// Value list order is total, used, free; for the example above the free figure
					// is 1,536,000,000.
					MemoryData.Add(MemorySize);
					MemoryData.Add(TmpSize);
					MemoryData.Add(checked(MemorySize - TmpSize));

					Memory.OID = "MEMORYMONITOR";
					Memory.Value = MemoryData;
					Memory.StatusText = "OK";
					Memory.Status = true;
					return Memory;
				}
				else
				{
					Memory = new PelbeVel.SNMP_Data();
					Memory.Status = false;
					Memory.StatusText = "Failed to get Netscaler Memory Usage";
					return Memory;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Memory.Status = false;
				Memory.StatusText = "Failed to get Netscaler Memory : " + ex.Message.ToString();
				ProjectData.ClearProjectError();
				return Memory;
			}
		} // End Function getSNMPNetscaler_Memory
	}
}
