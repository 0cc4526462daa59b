''' <summary>
''' The USB-CUnet unit's driver library: cunet.dll on Windows, libcunet.so under Mono.
''' Addresses: 2072 and 2006 are the input and output words; 2048 to 2063 are the output bits.
''' </summary>
Module Cunet
    ' Returns 1 when a unit opened.
    Declare Function cunet_usb_open Lib "cunet" () As Integer
    Declare Sub cunet_init Lib "cunet" (ByVal arg1 As Integer, ByVal arg2 As Integer, ByVal arg3 As Integer)
    Declare Function cunet_fw_ver Lib "cunet" () As Integer
    Declare Function cunet_dll_ver Lib "cunet" () As Integer
    ' Returns size bytes from the word address, low byte first.
    Declare Function cunet_in Lib "cunet" (ByVal address As Integer, ByVal size As Integer) As Integer
    Declare Sub cunet_on Lib "cunet" (ByVal bit As Integer)
    Declare Sub cunet_off Lib "cunet" (ByVal bit As Integer)
End Module
