Imports System.IO
Imports System.Reflection
Imports Mirinex.Util.Media.MuteForSkype.Extension

Public Class PluginManager

    Private Shared PluginInstances As New ArrayList

    ''' <summary>
    ''' Runs once, before PluginManager is first used. An error, such as a missing plugins folder,
    ''' goes to the program's ThreadException handler and not out of here, where it would make the
    ''' type unusable for the rest of the run; the plug-ins read before it stay.
    ''' </summary>
    Shared Sub New()
        'search for a folder called plugins next to the application
        Dim PluginPath As String = (New DirectoryInfo(Assembly.GetEntryAssembly.Location)).Parent.FullName & "\plugins"
        Try
            ReadPlugins(PluginPath)
        Catch ex As System.Exception
            Application.OnThreadException(ex)
        End Try
    End Sub

    'Return all available plugin objects
    Public Shared Function GetPlugins() As ArrayList
        ' Callers get the shared list itself, so a later ReadPlugins empties it under them.
        Return PluginInstances
    End Function


    'Read the Plugins folder and create a private instance for each plugin
    Public Shared Sub ReadPlugins(ByVal directory As String)

        ' Cleared before the folder check, so a missing folder leaves the list empty as well
        ' as throwing.
        PluginInstances.Clear()

        If Not System.IO.Directory.Exists(directory) Then
            Throw New System.Exception("Plugin directory doesn't exist")
        End If

        ' Only top-level *.dll files are scanned, not subfolders.
        Dim pluginFiles As String() = System.IO.Directory.GetFiles(directory, "*.dll")

        For Each file As String In pluginFiles

            Dim pluginAssembly As Assembly = Assembly.LoadFrom(file)
            Dim availableTypes As Type() = pluginAssembly.GetTypes()

            For Each t As Type In availableTypes

                If IsSupportedPlugin(t) Then
                    ' Every matching type in every file gets one instance, created by its full
                    ' name.
                    PluginInstances.Add(pluginAssembly.CreateInstance(t.ToString))
                End If

            Next

        Next

    End Sub

    'Check if a type is a valid (interface implementing) type
    Private Shared Function IsSupportedPlugin(ByVal t As Type) As Boolean
        Dim myFilter As New TypeFilter(AddressOf CompareInterfaces)
        Dim myInterfaceFilter As String() = {"Mirinex.Util.Media.MuteForSkype.Extension.IMuter"}
        Dim myTypes As Type() = t.FindInterfaces(myFilter, myInterfaceFilter(0))
        Return (myTypes.Length > 0)
    End Function

    'Filter function, which checks if an interfacetype matches a given interface type
    Private Shared Function CompareInterfaces(ByVal typeObj As Type, ByVal criteriaObj As [Object]) As Boolean
        ' Matches by full interface name, not by type identity.
        If typeObj.ToString() = criteriaObj.ToString() Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
