' Stand-in for one member of System.Configuration.ConfigurationManager, compiled into ZenneTec where the build is not on
' Windows (as stubs/OleDb is). Mono's ConfigurationManager.RefreshSection does nothing, so a setting that the program saves
' while it runs (a dropped or browsed workbook, Save on the settings tab, Select on the companies tab, the unattended run's
' workbook) would not be read again in that run. Visual Basic binds this class before the library's, so the program's
' own calls reach it: AppSettings and OpenExeConfiguration hand on to the library's ConfigurationManager, and
' RefreshSection makes that one read the config file anew.
Imports System.Collections.Specialized
Imports System.Reflection

Namespace Global.System.Configuration

    Friend NotInheritable Class ConfigurationManager

        ''' <summary>The library's ConfigurationManager, which this class hides from the program.</summary>
        Private Shared ReadOnly Library As Type = GetType(Configuration).Assembly.GetType("System.Configuration.ConfigurationManager")

        Public Shared ReadOnly Property AppSettings As NameValueCollection
            Get
                Return DirectCast(Library.GetProperty("AppSettings").GetValue(Nothing), NameValueCollection)
            End Get
        End Property

        Public Shared Function OpenExeConfiguration(exePath As String) As Configuration
            Return DirectCast(Library.GetMethod("OpenExeConfiguration", {GetType(String)}).Invoke(Nothing, {exePath}), Configuration)
        End Function

        ''' <summary>Puts a new config system of the library's own kind in the place of the one that has read the file, so
        ''' that the next read of a section reads the file again.</summary>
        Public Shared Sub RefreshSection(sectionName As String)
            Dim system As FieldInfo = Library.GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
            system.SetValue(Nothing, Activator.CreateInstance(system.GetValue(Nothing).GetType(), True))
        End Sub

    End Class

End Namespace
