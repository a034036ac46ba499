' Exposes the form's player, recorder and settings-sync objects as read-only properties, holds a
' named-pipe server, and passes each window message through dark-mode handling before default
' processing.
Imports System.IO.Pipes
Imports System.Security.Principal
Imports System.Threading
Imports Tray_Streamer.DarkMode
Imports Tray_Streamer.SharedCode
Imports Tray_Streamer.Theming

Partial Public Class FrmMain
    Inherits Form


#Region "Forms-Controls"


#End Region

#Region "Variables"

    ''' <summary>
    ''' WithEvents lets Handles clauses on this form receive the server's events.
    ''' </summary>
    Private WithEvents PipeServer As NamedPipes.Server

#End Region

#Region "Properties"

    ''' <summary>
    ''' These attributes keep the property out of the designer's property grid and generated
    ''' designer code.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Player As ClsStreamPlayer
        Get
            Return Pplayer
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Recorder As ClsStreamRecorder
        Get
            Return Rrecorder
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Sync As ClsSettingsSync
        Get
            Return Ssync
        End Get
    End Property

#End Region

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Theming errors are swallowed so MyBase.WndProc still runs for every message.
        Try
            DarkMode.WndProc(Me, m, FormTheme)
        Catch ex As Exception
        End Try
        MyBase.WndProc(m)
    End Sub

End Class
