Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.pRoMiSeProgramProperty

    ''' <summary>
    ''' Program property values from ProgramPropertyValue. A value may be set for every shop and
    ''' computer (ShopID 0, ComputerID 0), for one shop (ComputerID 0) or for one computer; the most
    ''' specific one wins.
    ''' </summary>
    Public Class ProgramPropertyFunction

        Public Enum PropertyProgramType
            POS = 1
        End Enum

        Public Class ProgramProperty_Data
            Public PropertyID As Integer
            Public PropertyValue As String
        End Class

        Public Shared Function ListProgramPropertyIntoList(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal programType As PropertyProgramType, ByVal shopID As Integer, ByVal comID As Integer) As List(Of ProgramProperty_Data)
            Dim values As New Dictionary(Of Integer, ProgramProperty_Data)
            ' Rows come from the least to the most specific, so a later row replaces an earlier one.
            Using cmd As New MySqlCommand("Select PropertyID, PropertyValue From ProgramPropertyValue " &
                                          "Where ProgramTypeID = @type AND ((ShopID = 0 AND ComputerID = 0) OR (ShopID = @shop AND ComputerID = 0) OR ComputerID = @com) " &
                                          "Order by PropertyID, ComputerID <> 0, ShopID <> 0", cnn)
                cmd.Parameters.AddWithValue("@type", CInt(programType))
                cmd.Parameters.AddWithValue("@shop", shopID)
                cmd.Parameters.AddWithValue("@com", comID)
                Using reader As MySqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim data As New ProgramProperty_Data
                        data.PropertyID = reader.GetInt32(0)
                        data.PropertyValue = If(reader.IsDBNull(1), "", reader.GetString(1))
                        values(data.PropertyID) = data
                    End While
                End Using
            End Using
            Return New List(Of ProgramProperty_Data)(values.Values)
        End Function

        Public Shared Function GetProgramPropertyValue(ByVal programPropertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer, ByVal defaultValue As Object) As Object
            If programPropertyList IsNot Nothing Then
                For Each data As ProgramProperty_Data In programPropertyList
                    If data.PropertyID = propertyID Then Return data.PropertyValue
                Next
            End If
            Return defaultValue
        End Function

    End Class

End Namespace
