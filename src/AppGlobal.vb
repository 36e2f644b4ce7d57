Imports System.Globalization

''' <summary>
''' The program's shared objects: its one Database, and the date formatting that SQL literals use.
''' </summary>
Public Class AppGlobal

    Public Shared ReadOnly DB As New Database

    Public Class Format
        ''' <summary>
        ''' Formats in the Gregorian calendar with "/" and ":" as written in the pattern, whatever
        ''' the machine's culture, e.g. "yyyy/MM/dd" gives 2000/01/02.
        ''' </summary>
        Public Shared Function ToGG(ByVal datDate As Date, ByVal strFormat As String) As String
            Return datDate.ToString(strFormat, CultureInfo.InvariantCulture)
        End Function
    End Class

End Class
