' How a device's features are ordered on the devices page (saved order and the page's edit copy).
Namespace Global.Scheduler.Classes.Model.Devices
    Public Enum PriorityDisplayType
        Normal = 0
        Prioritized = 1
    End Enum

    Public Class FeatureDisplayPriorityCard
        Public Property Ref As Integer
        Public Property DisplayType As PriorityDisplayType
        Public Property DisplayIndex As Integer
    End Class
End Namespace
