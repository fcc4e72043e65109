' Exposes a region's identifier, name and code as read-only properties. The Friend fields are
' filled only by code in the same assembly, and both strings start empty, not Nothing.
Namespace Data
Public Class RegionBriefInfo
    ' Private fields
    Friend _regionId As Integer
    Friend _regionName As String = ""
    Friend _regionCode As String = ""

    Public ReadOnly Property RegionId As Integer
        Get
            Return _regionId
        End Get
    End Property
    Public ReadOnly Property RegionName As String
        Get
            Return _regionName
        End Get
    End Property
    Public ReadOnly Property RegionCode As String
        Get
            Return _regionCode
        End Get
    End Property

End Class
End Namespace
