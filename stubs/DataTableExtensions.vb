' Stand-in for DataTableExtensions.AsDataView (System.Data.DataSetExtensions): Mono's build of that
' library throws PlatformNotSupportedException from it. Declared in the program's own sources, it
' is taken before the one in System.Data.DataSetExtensions.
Imports System.Runtime.CompilerServices

Namespace Global.System.Data

    Public Module DataTableExtensions

        ''' <summary>A view of all the table's rows.</summary>
        <Extension()>
        Public Function AsDataView(table As DataTable) As DataView
            Return New DataView(table)
        End Function

    End Module

End Namespace
