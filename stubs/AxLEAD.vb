' Stand-in for the LEAD imaging ActiveX control (AxLEADLib.AxLEAD), which is not to be had here. An
' imaging control is not rebuilt: this is a plain control with the members frmDummy's designer code
' sets, so that the form opens. It has no state of its own to restore from OcxState.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace AxLEADLib

    Public Class AxLEAD
        Inherits Control
        Implements ISupportInitialize

        Public Property OcxState As AxHost.State

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
