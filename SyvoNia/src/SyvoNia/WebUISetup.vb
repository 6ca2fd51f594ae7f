' Holds the constants, per-page fields and constructor for the setup web page, which builds on the
' scheduler page builder.
Imports System.Web.HttpUtility
Imports Scheduler
Imports HomeSeerAPI
Imports Scheduler.PageBuilderAndMenu
Imports System.Web

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Partial Friend Class WebUISetup
    Inherits clsPageBuilder

#Region "Constants"

    Private Const LEFT_CELL_WIDTH As String = "width:300px"
    ''' <summary>
    ''' Shadows hides any inherited PAGE_NAME, so references through this class yield "setup".
    ''' </summary>
    Public Shadows Const PAGE_NAME As String = "setup"
#End Region

#Region "Variables"

    Private TabLayout As SetupLayout.TabLayoutHolder
    Dim new_user As String = ""
    Dim new_pass As String = ""
    Dim user_rights_new As String = ""
    Dim upload_complete As Boolean
    Dim gLogColorMessage As String = ""
#End Region
    ''' <summary>
    ''' The page name is passed unchanged to the base builder.
    ''' </summary>
    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub


End Class
End Namespace
