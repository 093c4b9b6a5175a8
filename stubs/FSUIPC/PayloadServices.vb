' Stand-in for the FSUIPC client library's payload services. The stand-in simulator has no
' aircraft loaded, so every weight and the fuel capacity read zero.
Public Class PayloadServices

    Public ReadOnly Property PayloadWeightLbs As Double
    Public ReadOnly Property GrossWeightLbs As Double
    Public ReadOnly Property FuelWeightLbs As Double
    Public ReadOnly Property MaxGrossWeightLbs As Double
    Public ReadOnly Property FuelCapacityUSGallons As Double

    Public Sub RefreshData()
        FSUIPCConnection.CheckOpen()
    End Sub

End Class

' Stand-in for the FSUIPC client library's exception: thrown when the simulator can't be reached.
Public Class FSUIPCException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
