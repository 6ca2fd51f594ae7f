''' <summary>
''' Declares one project-wide SC_Main instance and a set of delegate signatures; each delegate is a
''' Sub that takes no argument or a single String or Integer.
''' </summary>
Module GlobalVars
  ''' <summary>
  ''' Because this is a public field in a module, any code in the project can read or replace it
  ''' without qualifying the name.
  ''' </summary>
  Public gscmain As SyvoNia.SC_Main
End Module

#Region "Delegates"
''' <summary>
''' Friend scope limits these delegate types to this assembly.
''' </summary>
Friend Delegate Sub StartUpCompleteDelegate()
Friend Delegate Sub LogEntryDelegate(ByVal entry As String)
Friend Delegate Sub SetTextCallback(ByVal txt As String)
Friend Delegate Sub ProgressBarMaxDelegate(ByVal max As Integer)
Friend Delegate Sub ProgressBarValueDelegate(ByVal value As Integer)
Friend Delegate Sub ShutdownDelegate()
Friend Delegate Sub SetSplashDelegate()
Friend Delegate Sub EnableButtonsDelegate()
Friend Delegate Sub EnableRegisterButtonDelegate()
Friend Delegate Sub EnableContinueButtonDelegate()
Friend Delegate Sub EnableProButtonDelegate()
Friend Delegate Sub SetRegisterButtonTextDelegate(ByVal txt As String)
Friend Delegate Sub DisplayLicenseIDDelegate()
#End Region
