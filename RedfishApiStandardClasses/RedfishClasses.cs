/*
 * Plain data types that Newtonsoft.Json fills from Redfish JSON: the service root, collections,
 * chassis, computer systems, storage, and thermal and sensor resources. Small wrapper types pair a
 * parsed object with a Status flag and a StatusText message. Resources point at each other through
 * objects that hold only an "@odata.id" path. A caller reads a resource, takes such a path,
 * requests it, and deserializes the reply into the matching type. None of the types holds logic
 * beyond constructor defaults.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace RedfishApiStandardClasses
{
	/// <summary>
	/// Holds the JSON text of a reply together with the Uri it came from and the ResponseCode, so
	/// it can be deserialized into one of the types below.
	/// </summary>
	[Serializable]
	public class RedFishData
	{
		/// <summary>
		/// JsonData is a public field rather than a property, but Json.NET reads and writes public
		/// fields by default, so it serializes along with the properties.
		/// </summary>
		public string JsonData;
		public string Uri { get; set; }
		public string ResponseCode { get; set; }
		public bool Status { get; set; }
		public string StatusText { get; set; }
	}
	/// <summary>
	/// Root is nullable, so callers check it, along with Status, before reading any link from it.
	/// </summary>
	[Serializable]
	public class RedfishRootserviceResult
	{
		public bool Status { get; set; }
		public string StatusText { get; set; }
		public RootService? Root { get; set; }
	}
	[Serializable]
	public  class RedfishChassisListResult
	{
		public bool Status { get; set; }
		public string StatusText { get; set; }

		public List<Chassis?>? ChassisList { get; set; }

		/// <summary>
		/// The list starts empty rather than null, so results can be added without a null check.
		/// With default settings, Json.NET adds deserialized items into this existing list instead
		/// of replacing it.
		/// </summary>
		public RedfishChassisListResult()
		{
			ChassisList = new List<Chassis?>();
		}
	}

	[Serializable]
	public class RedfishChassisResult
	{
		public bool Status { get; set; }
		public string StatusText { get; set; }
		public string URI { get; set; }
		public Chassis? Chassis { get; set; }

	}

	[Serializable]
	public class AccountService
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string id { get; set; }
	}

	[Serializable]
	public class CertificateService
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string odataid { get; set; }
	}

	/// <summary>
	/// A collection lists its members only as links, so reading their content takes one more
	/// request per Members entry, using its odataid.
	/// </summary>
	[Serializable]
	public class RedfishCollection
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string? id { get; set; }
		[JsonProperty(PropertyName = "@odata.type")]
		public string? OdataType { get; set; }
		public List<RedfishRef>? Members { get; set; }
		public string? Name { get; set; }
	}

	[Serializable]
	public class ComponentIntegrity
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string id { get; set; }
	}

	[Serializable]
	public class EventService
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string id { get; set; }
	}

	[Serializable]
	public class KeyService
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string id { get; set; }
	}

	[Serializable]
	public class Sessions
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string odataid { get; set; }
	}

	/// <summary>
	/// Only Sessions is modeled, and Json.NET ignores unknown JSON members by default. When
	/// ComputerSystem.Links uses this type, any other links in that object are dropped.
	/// </summary>
	[Serializable]
	public class Links
	{
		public Sessions? Sessions { get; set; }
	}

	[Serializable]
	public class Managers
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string odataid { get; set; }
	}

	/// <summary>
	/// Levels is a flag, while MaxLevels carries the depth limit; if the JSON omits MaxLevels, it
	/// reads as 0.
	/// </summary>
	[Serializable]
	public class ExpandQuery
	{
		public bool ExpandAll { get; set; }
		public bool Levels { get; set; }
		public bool Links { get; set; }
		public int MaxLevels { get; set; }
		public bool NoLinks { get; set; }
	}

	[Serializable]
	public class ProtocolFeaturesSupported
	{
		public bool ExcerptQuery { get; set; }
		public ExpandQuery? ExpandQuery { get; set; }
		public bool FilterQuery { get; set; }
		public bool OnlyMemberQuery { get; set; }
		public bool SelectQuery { get; set; }
	}

	[Serializable]
	public class Registries
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string odataid { get; set; }
	}

	[Serializable]
	public class SessionService
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string odataid { get; set; }
	}

	[Serializable]
	public class Systems
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string odataid { get; set; }
	}

	[Serializable]
	public class Tasks
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string odataid { get; set; }
	}

	[Serializable]
	public class UpdateService
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string odataid { get; set; }
	}

	[Serializable]
	public  class RootService
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string? odataid { get; set; }
		[JsonProperty(PropertyName = "@odata.type")]
		public string? odatatype { get; set; }
		public RedfishRef? AccountService { get; set; }
		public RedfishRef? CertificateService { get; set; }
		public RedfishRef? Chassis { get; set; }
		public RedfishRef? ComponentIntegrity { get; set; }
		public RedfishRef? EventService { get; set; }
		public string? Id { get; set; }
		public KeyService? KeyService { get; set; }
		public Links? Links { get; set; }
		public Managers? Managers { get; set; }
		public string Name { get; set; }
		public ProtocolFeaturesSupported? ProtocolFeaturesSupported { get; set; }
		public string RedfishVersion { get; set; }
		public RedfishRef? Registries { get; set; }
		public SessionService? SessionService { get; set; }
		public RedfishRef? Systems { get; set; }
		public RedfishRef? Tasks { get; set; }
		public string UUID { get; set; }
		public RedfishRef? UpdateService { get; set; }
		public string Vendor { get; set; }
		public string Product { get; set; }

		/// <summary>
		/// Name, UUID, Vendor and Product start as empty strings, so they are not null when the
		/// JSON omits them. RedfishVersion has no default and stays null in that case.
		/// </summary>
		public RootService()
		{
			this.Name = ""; this.UUID = "";
			this.Vendor = ""; this.Product = "";
		}
	}

	[Serializable]
	public class Chassis
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string? odataid { get; set; }
		[JsonProperty(PropertyName = "@odata.type")]
		public string? odatatype { get; set; }
		public string? AssetTag { get; set; }
		public string? ChassisType { get; set; }
		public RedfishRef? Controls { get; set; }
		/// <summary>
		/// The dimensions are non-nullable doubles. An omitted value reads as 0, which cannot be
		/// told apart from a reported 0, and a JSON null makes Json.NET throw a conversion error.
		/// </summary>
		public double DepthMm { get; set; }
		public RedfishRef? EnvironmentMetrics { get; set; }
		public double HeightMm { get; set; }
		public string? Id { get; set; }
		public string? IndicatorLED { get; set; }
		public ChassisLinks? Links { get; set; }
		public ChassisLocation? Location { get; set; }
		public string? Manufacturer { get; set; }
		public string? Model { get; set; }
		public string? Name { get; set; }
		public string? PartNumber { get; set; }
		public RedfishRef? Power { get; set; }
		public string? PowerState { get; set; }
		public RedfishRef? PowerSubsystem { get; set; }
		public string? SKU { get; set; }
		public RedfishRef? Sensors { get; set; }
		public string? SerialNumber { get; set; }
		public Status? Status { get; set; }
		public RedfishRef? Thermal { get; set; }
		public RedfishRef? ThermalSubsystem { get; set; }
		public RedfishRef? TrustedComponents { get; set; }
		public double WeightKg { get; set; }
		public double WidthMm { get; set; }
	}


	/// <summary>
	/// Members typed object (Actions, Boot, BootProgress, MemorySummary, ProcessorSummary, Oem) are
	/// filled by Json.NET with JToken values such as JObject, so callers read them through that
	/// API.
	/// </summary>
	[Serializable]
	public class ComputerSystem
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string OdataId { get; set; }
		[JsonProperty(PropertyName = "@odata.type")]
		public string OdataType { get; set; }
		public object Actions { get; set; }
		public string AssetTag { get; set; }
		public RedfishRef Bios { get; set; }
		public string BiosVersion { get; set; }
		public object Boot { get; set; }
		public object BootProgress { get; set; }
		public RedfishRef Certificates { get; set; }
		public string Description { get; set; }
		public RedfishRef EthernetInterfaces { get; set; }
		public RedfishRef GraphicsControllers { get; set; }
		public string HostName { get; set; }
		public List<string> HostingRoles { get; set; }
		public string Id { get; set; }
		/// <summary>
		/// IndicatorLed, Sku and Uuid differ in case from the Redfish names IndicatorLED, SKU and
		/// UUID. They still bind because Json.NET matches property names case-insensitively.
		/// </summary>
		public string IndicatorLed { get; set; }
		public string LastResetTime { get; set; }
		public Links Links { get; set; }
		public RedfishRef? LogServices { get; set; }
		public string Manufacturer { get; set; }
		public RedfishRef Memory { get; set; }
		public object MemorySummary { get; set; }
		public string Model { get; set; }
		public string Name { get; set; }
		public object? Oem { get; set; }
		public string PartNumber { get; set; }
		public string PowerState { get; set; }
		public object ProcessorSummary { get; set; }
		public RedfishRef Processors { get; set; }
		/// <summary>
		/// These are arrays of links rather than a single collection link like Processors, so each
		/// entry is requested separately.
		/// </summary>
		public List<RedfishRef> PCIeDevices { get; set; }
		public List<RedfishRef> PCIeFunctions { get; set; }
		public string Sku { get; set; }
		public RedfishRef SecureBoot { get; set; }
		public string SerialNumber { get; set; }
		public RedfishRef? SimpleStorage { get; set; }
		public RedfishRef? Storage { get; set; }
		public string SubModel { get; set; }
		public string SystemType { get; set; }
		public List<object> TrustedModules { get; set; }
		public RedfishRef UsbControllers { get; set; }
		public string Uuid { get; set; }
		public RedfishRef VirtualMedia { get; set; }
		public Status Status { get; set; }
	}

	/// <summary>
	/// Drives arrive as links that need further requests, while StorageControllers are embedded in
	/// the same reply and deserialize directly into StorageController objects.
	/// </summary>
	[Serializable]
	public class Storage
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string OdataId { get; set; }
		[JsonProperty(PropertyName = "@odata.type")]
		public string OdataType { get; set; }
		public RedfishRef Controllers { get; set; }
		public string Description { get; set; }
		public List<RedfishRef> Drives { get; set; }
		public string Id { get; set; }
		public List<Identifier> Identifiers { get; set; }
		public string Name { get; set; }
		public object? Oem { get; set; }
		public List<StorageController> StorageControllers { get; set; }
		public RedfishRef? Volumes { get; set; }
		public Status Status { get; set; }
	}

	/// <summary>
	/// DurableNameFormat names the format of the DurableName string, so the two are read as a pair.
	/// </summary>
	[Serializable]
	public class Identifier
	{
		public string DurableName { get; set; }
		public string DurableNameFormat { get; set; }
	}

	public class StorageController
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string OdataId { get; set; }
		public RedfishRef Assembly { get; set; }
		public string FirmwareVersion { get; set; }
		public string Manufacturer { get; set; }
		public string MemberId { get; set; }
		public string Model { get; set; }
		public string Name { get; set; }
		public double SpeedGbps { get; set; }
		public List<string> SupportedControllerProtocols { get; set; }
		public List<string>? SupportedRAIDTypes { get; set; }
		public Status Status { get; set; }
	}


	[Serializable]
	public class RedfishRef
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string? odataid { get; set; }
	}

	/// <summary>
	/// Both the lists and their entries are nullable. A walk over related systems or managers must
	/// handle a missing array as well as a null element.
	/// </summary>
	[Serializable]
	public class ChassisLinks
	{
		public List<RedfishRef?>? ComputerSystems { get; set; }
		public List<RedfishRef?>? ManagedBy { get; set; }
		public List<RedfishRef?>? ManagersInChassis { get; set; }
	}

	[Serializable]
	public class ChassisLocation
	{
		public Placement? Placement { get; set; }
		public PostalAddress? PostalAddress { get; set; }
	}

	[Serializable]
	public class Placement
	{
		public string? Rack { get; set; }
		/// <summary>
		/// RackOffset and HouseNumber are longs, so an omitted value reads as 0; RackOffsetUnits
		/// gives the unit that RackOffset counts in.
		/// </summary>
		public long RackOffset { get; set; }
		public string? RackOffsetUnits { get; set; }
		public string? Row { get; set; }
	}

	[Serializable]
	public class PostalAddress
	{
		public string? City { get; set; }
		public string? Country { get; set; }
		public long HouseNumber { get; set; }
		public string? Name { get; set; }
		public string? PostalCode { get; set; }
		public string? Street { get; set; }
		public string? Territory { get; set; }
	}

	/// <summary>
	/// Shared health block: Health covers the resource alone, HealthRollup also covers the
	/// resources beneath it, and State gives its enablement or presence.
	/// </summary>
	[Serializable]
	public class Status
	{
		public string? Health { get; set; }
		public string? HealthRollup { get; set; }
		public string? State { get; set; }
	}

	[Serializable]
	public class Thermal
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string? OdataId { get; set; }
		[JsonProperty(PropertyName = "@odata.type")]
		public string? OdataType { get; set; }
		public string? Id { get; set; }
		public string? Name { get; set; }
		public List<Fan?>? Fans { get; set; }
		public List<Redundancy?>? Redundancy { get; set; }
		public List<Temperature?>? Temperatures { get; set; }

		/// <summary>
		/// Fans, Redundancy and Temperatures start empty, so iteration works when the JSON omits an
		/// array. A JSON null still replaces them with null.
		/// </summary>
		public Thermal()
		{
			this.Fans = new List<Fan?>();
			this.Redundancy = new List<Redundancy?>();
			this.Temperatures = new List<Temperature?> { };
		}
	}

	[Serializable]
	public class PCIeDevice
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string OdataId { get; set; }
		public string AssetTag { get; set; }
		public string Description { get; set; }
		public string DeviceType { get; set; }
		public string FirmwareVersion { get; set; }
		public string ID { get; set; }
		public string Manufacturer { get; set; }
		public string Model { get; set; }
		public string Name { get; set; }
		public string PartNumber { get; set; }
		public string SKU { get; set; }
		public string SerialNumber { get; set; }
		public Status Status { get; set; }
	}

	[Serializable]
	public class Fan
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string OdataId { get; set; }
		public string Name { get; set; }
		public string FanName { get; set; }
		/// <summary>
		/// Readings and thresholds are longs. ReadingUnits gives what Reading counts, and an
		/// omitted threshold reads as 0 rather than as absent.
		/// </summary>
		public long LowerThresholdFatal { get; set; }
		public long MaxReadingRange { get; set; }
		public string MemberId { get; set; }
		public long MinReadingRange { get; set; }
		public string PhysicalContext { get; set; }
		public long Reading { get; set; }
		public string ReadingUnits { get; set; }
		public List<object> Redundancy { get; set; }
		public List<object> RelatedItem { get; set; }
		public RedfishRef PCIeFunction { get; set; }
		public Status Status { get; set; }
	}

	[Serializable]
	public class Redundancy
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string OdataId { get; set; }
		public string Name { get; set; }
		public long MaxNumSupported { get; set; }
		public string MemberId { get; set; }
		public long MinNumNeeded { get; set; }
		public string Mode { get; set; }
		public List<object> RedundancySet { get; set; }
		public Status Status { get; set; }
	}

	[Serializable]
	public class Temperature
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string OdataId { get; set; }
		public string Name { get; set; }
		public long MaxReadingRangeTemp { get; set; }
		public string MemberId { get; set; }
		public long MinReadingRangeTemp { get; set; }
		public string PhysicalContext { get; set; }
		/// <summary>
		/// ReadingCelsius and every threshold are whole-number longs. An omitted threshold reads as
		/// 0, which cannot be told apart from a real limit of 0 degrees.
		/// </summary>
		public long ReadingCelsius { get; set; }
		public List<object> RelatedItem { get; set; }
		public long SensorNumber { get; set; }
		public long UpperThresholdCritical { get; set; }
		public long UpperThresholdFatal { get; set; }
		public long UpperThresholdNonCritical { get; set; }
		public long LowerThresholdCritical { get; set; }
		public long LowerThresholdFatal { get; set; }
		public long LowerThresholdNonCritical { get; set; }
		public Status Status { get; set; }
	}

	/// <summary>
	/// Each Members entry is a link to one sensor, which needs its own request to read its values.
	/// </summary>
	[Serializable]
	public class Sensors
	{
		[JsonProperty(PropertyName = "@odata.id")]
		public string OdataId { get; set; }
		[JsonProperty(PropertyName = "@odata.type")]
		public string OdataType { get; set; }
		public string Name { get; set; }
		public List<RedfishRef> Members { get; set; }
		public long MembersOdataCount { get; set; }
	}
}
