''' <summary>
''' Empty public class with one reflection attribute and no members.
''' </summary>
<System.Reflection.Obfuscation()> _
Public Class Exports
End Class
