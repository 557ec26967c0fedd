''' <summary>
''' Declares an empty public class that has no members, state or behavior.
''' </summary>
Public Class VirtualKeypadClient

End Class
