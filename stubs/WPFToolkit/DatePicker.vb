' Stand-in for WPFToolkit's DatePicker: .NET Framework's own DatePicker does the work.
Namespace Microsoft.Windows.Controls

    Public Class DatePicker
        Inherits System.Windows.Controls.DatePicker
    End Class

End Namespace
