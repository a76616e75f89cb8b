Imports System.Runtime.Serialization

''' <summary>
''' Explicit values and EnumMember marks go over the wire; serializing a value without
''' EnumMember fails, so keep both sides in step.
''' </summary>
<DataContractAttribute(Name:="InstallStateInfo")>
Public Enum InstallStateInfo

    'Windows Install Errors
    <EnumMember>
    BadConfiguration = -6

    <EnumMember>
    UsedInvalidArgument = -2

    'Windows Install Errors
    'UnKnown Package
    <EnumMember>
    UnKnownPackage = -1

    'File is being advertised
    <EnumMember>
    Advertised = 1

    ' File not installed
    <EnumMember>
    Absent = 2

    ' File is installed
    <EnumMember>
    Installed = 6

End Enum
