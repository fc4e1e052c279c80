Imports Fennoren.Shopaid.Interfaces

Namespace Global.Fennoren.Web.Util4IPPrint

    ''' <summary>Finds the print formats among the loaded assemblies.</summary>
    Public Class IPFormatFactory

        ''' <summary>A new instance of the IIPPrint class with that name, or Nothing.</summary>
        Public Shared Function PlugFormat(ByVal FormatName As String) As IIPPrint
            For Each Asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If Asm.IsDynamic Then Continue For
                For Each PrintType As Type In Asm.GetExportedTypes()
                    If PrintType.Name = FormatName AndAlso GetType(IIPPrint).IsAssignableFrom(PrintType) AndAlso Not PrintType.IsAbstract Then
                        Return CType(Activator.CreateInstance(PrintType), IIPPrint)
                    End If
                Next
            Next
            Return Nothing
        End Function

    End Class

End Namespace
