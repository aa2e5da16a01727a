' Entry point that builds the add-on object and keeps the Windows message loop running only when
' construction reports success.
Option Explicit On

Imports System.Windows.Forms
Imports Integration_AddonBase

Module SubMain
    Private m_SBO_AddOn As SBO_AddOn

    <STAThread>
    Public Sub Main()

        Dim bFlag As Boolean

        Try
            ' bFlag starts False, so the application exits unless this constructor sets it True.
            m_SBO_AddOn = New Integration_Modules(Application.StartupPath, "Integration Addon", bFlag)
            If bFlag Then
                Application.Run()
            Else
                Application.Exit()
            End If
        Catch ex As Exception
            ' Any exception raised while constructing or running is shown as a message box before
            ' Main returns.
            MsgBox(ex.ToString)
        End Try

    End Sub

End Module
