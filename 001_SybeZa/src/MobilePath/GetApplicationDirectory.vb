Imports System.IO                                                                     'Must import these name spaces
Imports System.Reflection                                                                                          'Allows access to assembly
Namespace MobilePath
Public Class GetApplicationDirectory

    ''' <summary>This returns the last used drive path to execute this assembly.</summary> 
    Public Shared ReadOnly Property GetAppDir() As String
        Get
            ' GetDirectoryName drops the file name from the executing assembly's Location, leaving
            ' the folder it was loaded from.
            Return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

End Class
End Namespace
