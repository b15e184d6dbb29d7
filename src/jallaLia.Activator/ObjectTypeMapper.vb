Imports jallaLia.Contracts

''' <summary>
''' The codecs start each buffer with a 32-character header, a fixed GUID for each object type.
''' </summary>
Friend Module ObjectTypeMapper

  ' One header for each IActivator.EObjectType, in the enum's order.
  Private ReadOnly ObjectTypeHeaders As String() = {
    "EE25875968EA40DCBB17438FBBE3CC64",
    "CA78CCF680C14A18969DB3F4757C6CAB",
    "9675A87C29344698AF084007B5C52695",
    "A3D9A211F4384E678DD25AAB77F5D0C5",
    "5F004980551A4F3FBA6A8747010BB10F",
    "976F12785B9947CCA6BE16D19FF76DDD",
    "75C4A823FD5D4D0DB4F269339131D14E",
    "36F87CD89279408FA344F83D1A4BB80B",
    "07953EC6AE1F45B9AE16FECBBE4901F5",
    "8169FACA50254111937E5EEB924164E3",
    "8DB281A5E7EF428680F01214E19CA715"
  }

  Public Function ParseObjectType(ByVal typeName As String) As IActivator.EObjectType
    Dim index As Integer = Array.IndexOf(ObjectTypeHeaders, typeName)
    If index < 0 Then Return IActivator.EObjectType.otUnknown
    Return CType(index, IActivator.EObjectType)
  End Function

  Public Function GetObjectTypeName(ByVal objectType As IActivator.EObjectType) As String
    Return ObjectTypeHeaders(objectType)
  End Function

End Module
