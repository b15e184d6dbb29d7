''' <summary>
''' Reports readiness as a Boolean, exposes state untyped as Object, and offers Reset.
''' </summary>
Friend Interface IStatusReporter
   Function IsReady() As Boolean
   Function GetState() As Object
   Sub Reset()

End Interface
