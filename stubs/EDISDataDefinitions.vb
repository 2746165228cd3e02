' Stand-in for the EDIS data definitions: the benefit record sent to the EBT host.
Namespace EDISDataDefinitions

    Public Class BenefitsData
        Public Property ItemCode As New List(Of String)
        Public Property AvailableUnits As New List(Of String)
    End Class

End Namespace
