Imports System.Globalization

Namespace Global.pRoMiSeUtil

    ''' <summary>
    ''' Literal and business-day helpers shared by the point-of-sale program's SQL.
    ''' </summary>
    Public Module pRoMiSeUtil

        ''' <summary>
        ''' A quoted 'yyyy-MM-dd' literal, whatever the machine's culture.
        ''' </summary>
        Public Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' A quoted 'yyyy-MM-dd HH:mm:ss' literal, whatever the machine's culture.
        ''' </summary>
        Public Function FormatDateTimeForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' Doubles \ and ' so the text can stand inside a quoted SQL string.
        ''' </summary>
        Public Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            Return Replace(Replace(text, "\", "\\"), "'", "''")
        End Function

        ''' <summary>
        ''' The business day of a time in a shop open from openHour to closeHour. When the shop
        ''' closes after midnight, a time before the open hour still belongs to the day before.
        ''' </summary>
        Public Function GetOperateDay(ByVal value As Date, ByVal openHour As Date, ByVal closeHour As Date) As Date
            If closeHour.TimeOfDay <= openHour.TimeOfDay AndAlso value.TimeOfDay < openHour.TimeOfDay Then
                Return value.Date.AddDays(-1)
            End If
            Return value.Date
        End Function

    End Module

End Namespace
