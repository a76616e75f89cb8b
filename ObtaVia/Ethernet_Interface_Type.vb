''' <summary>
''' ifType (1.3.6.1.2.1.2.2.1.3) of Ethernet ports: switches report their GigabitEthernet ports as
''' ethernetCsmacd (6), the IANAifType gigabitEthernet (117) being obsolete.
''' </summary>
Public Enum Ethernet_Interface_Type
    GigabitEthernet = 6
End Enum
