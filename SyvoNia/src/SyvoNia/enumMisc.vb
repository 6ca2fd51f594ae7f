Namespace SyvoNia
''' <summary>
''' Device MISC bits the global search (Web_UI_BootstrapDefault.DoGlobalSearch) names for voice assistants; cast to
''' HomeSeerAPI.Enums.dvMISC, so each shares that enum's bit. Can_Dim has no dvMISC bit of its own: it takes the next free one.
''' </summary>
<Flags>
Public Enum enumMisc
    Alexa_Yes = HomeSeerAPI.Enums.dvMISC.ECHOSH
    Google_Yes = HomeSeerAPI.Enums.dvMISC.GOOGLE
    Can_Dim = &H10000000
End Enum
End Namespace
