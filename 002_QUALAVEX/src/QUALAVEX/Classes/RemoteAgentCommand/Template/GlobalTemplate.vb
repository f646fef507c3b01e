' Declares an empty public class in the template namespace that holds no state or behavior.
Namespace QUALAVEX.Classes.RemoteAgentCommand.Template
    Public Class GlobalTemplate
    End Class
End Namespace
