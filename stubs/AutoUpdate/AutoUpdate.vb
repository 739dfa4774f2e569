' Stand-in for the updater program, written for this project; it installs nothing.
' It writes the arguments it was started with to "Paclink AutoUpdate.args" beside itself and exits.
Imports System.IO

Module AutoUpdate

    Sub Main()
        Dim sFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location)
        File.WriteAllText(Path.Combine(sFolder, "Paclink AutoUpdate.args"), Command())
    End Sub

End Module
