Namespace MyAutoUpdateDBData

    Public Class EnumClass
        Public Enum SqlDMLType
            INSERT
        End Enum
    End Class

    Public Class BaseFun
        ''' <summary>One @par&lt;column&gt; parameter for each column of the row, typed from the column.</summary>
        Public Shared Function GetSQLParamsReady(ByVal parRow As DataRow, Optional ByVal parPrefix As String = Nothing, Optional ByVal parTableName As String = Nothing) As MyDBTools.DBBaseTool.ParameterCollection
            Dim sp As New MyDBTools.DBBaseTool.ParameterCollection
            For Each col As DataColumn In parRow.Table.Columns
                ' The name is the prefix (default "@par") plus the column name, so column Qty
                ' gives @parQty. The value is the row's field as stored, so an empty field is sent
                ' as DBNull.Value.
                Dim p As New SqlParameter(If(parPrefix, "@par") & col.ColumnName, parRow(col))
                ' Only these six type codes set SqlDbType. Any other column type, such as Boolean
                ' or Int64, keeps the type SqlParameter infers from the value.
                Select Case Type.GetTypeCode(col.DataType)
                    Case TypeCode.String : p.SqlDbType = SqlDbType.NVarChar
                    Case TypeCode.DateTime : p.SqlDbType = SqlDbType.DateTime
                    Case TypeCode.Int16 : p.SqlDbType = SqlDbType.SmallInt
                    Case TypeCode.Int32 : p.SqlDbType = SqlDbType.Int
                    Case TypeCode.Decimal : p.SqlDbType = SqlDbType.Decimal
                    Case TypeCode.Double : p.SqlDbType = SqlDbType.Float
                End Select
                sp.Add(p)
            Next
            Return sp
        End Function
    End Class

End Namespace
