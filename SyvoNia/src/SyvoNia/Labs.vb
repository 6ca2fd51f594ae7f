' Sets a global flag, reads the relationship of every device in two full passes, then writes the
' configuration database. The flag is turned off in Finally even when a step throws. The values
' read are discarded, so the passes matter only for what the property reads do while the flag is
' on.
Imports System.Web
Imports Scheduler

Namespace SyvoNia
Module Labs
	Public Sub FixParentChild()
		Try
			Scheduler.Global_Vars.gParentChildFixEnable = True
			Dim dvenum As Classes.clsDeviceEnumeration
			'first fetches all the derived data, use it to fix some things
			dvenum = Scheduler.Global_Utils.DV_Request(Classes.DeviceList_Request.ALLDEVICES_DATA, "")
			If dvenum Is Nothing Then Exit Sub
			Do While Not dvenum.Finished
				Dim a As Classes.DeviceClass = dvenum.GetNext
				If a Is Nothing Then Continue Do
				Dim b As HomeSeerAPI.Enums.eRelationship = a.HSRelationship
			Loop

			dvenum = Scheduler.Global_Utils.DV_Request(Classes.DeviceList_Request.ALLDEVICES_DATA, "")
			Do While Not dvenum.Finished
				Dim a As Classes.DeviceClass = dvenum.GetNext
				If a Is Nothing Then Continue Do
				Dim b As HomeSeerAPI.Enums.eRelationship = a.HSRelationship
			Loop
			AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.WRITETHISDB, gConfigFilename, 0)
		Catch ex As Exception
			Throw
		Finally
			Scheduler.Global_Vars.gParentChildFixEnable = False
		End Try
	End Sub
End Module
End Namespace
