' Runs a device pass with the global parent-child fix flag raised. Every device is enumerated
' twice, its HSRelationship is read and the value discarded, and the configuration is then written
' back. The flag is cleared after the Try, so it resets even when enumeration or the write fails.
Namespace SyvoNia
Module Labs
   Public Sub FixParentChild()
      Try
         SyvoNia.Global_Vars.gParentChildFixEnable = True

         Dim enumerator As Scheduler.Classes.clsDeviceEnumeration = Scheduler.Global_Utils.DV_Request(Scheduler.Classes.DeviceList_Request.All_Devices, "")
         Dim dev As Scheduler.Classes.DeviceClass
         Dim the_relationship As HomeSeerAPI.Enums.eRelationship

         ' Without a device list the Try ends early and no configuration is written.
         If enumerator Is Nothing Then Exit Try

         Do While enumerator.Finished = False
            dev = enumerator.GetNext

            If dev Is Nothing Then Continue Do
            the_relationship = dev.HSRelationship
         Loop

         enumerator = Scheduler.Global_Utils.DV_Request(Scheduler.Classes.DeviceList_Request.All_Devices, "")
         Do While enumerator.Finished = False
            dev = enumerator.GetNext

            If dev Is Nothing Then Continue Do
            the_relationship = dev.HSRelationship
         Loop

         AlvoTra.Database_Utils.DoDBConfigItem(Scheduler.Classes.DBDoWhat.Write, Global_Vars.gConfigFilename, 0)
      Catch ex As Exception

      End Try

      SyvoNia.Global_Vars.gParentChildFixEnable = False
   End Sub
End Module
End Namespace
