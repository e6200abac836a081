Partial Class Application

    <Global.System.Diagnostics.DebuggerHiddenAttribute()>  _
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Dim i As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
            Return i
        End Get
    End Property
End Class
