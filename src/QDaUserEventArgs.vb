' Declares an event-argument type that adds no members to EventArgs.
Imports System.Windows.Forms

Friend Class QDaUserEventArgs
    Inherits EventArgs

End Class
