Imports System.ComponentModel

Namespace Controls
    ''' <summary>Copies of controls.</summary>
    Public Class ControlFactory
        ''' <summary>A new control of ctl's type with the properties its designer would keep copied over; children are not copied.</summary>
        Public Shared Function CloneCtrl(ctl As Control) As Control
            Dim ret As Control = CType(Activator.CreateInstance(ctl.GetType()), Control)
            For Each p As PropertyDescriptor In TypeDescriptor.GetProperties(ctl)
                If Not p.IsReadOnly AndAlso p.Name <> "Parent" AndAlso p.ShouldSerializeValue(ctl) Then p.SetValue(ret, p.GetValue(ctl))
            Next
            Return ret
        End Function
    End Class
End Namespace
