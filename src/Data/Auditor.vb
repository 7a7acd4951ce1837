Imports VelmeNex.StrataFrame.Business

Namespace Data
    ''' <summary>
    ''' Records the updates and deletes of a business object, before they are saved, in the table
    ''' AuditTableName of its data source: one record per changed field of an updated row and
    ''' one per deleted row. Data\AuditRecords.sql, shipped beside the library, creates the table.
    ''' </summary>
    Public NotInheritable Class Auditor

        ''' <summary>
        ''' The table the audit records are written to.
        ''' </summary>
        Public Const AuditTableName As String = "[dbo].[AuditRecords]"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Records the pending updates and deletes of the business object's table when its
        ''' AuditDataChanges is set and NeverAuditDataChanges is not.
        ''' </summary>
        Public Shared Sub InsertAuditRecords(ByVal BusinessObject As BusinessLayer)
            If BusinessObject.NeverAuditDataChanges OrElse Not BusinessObject.AuditDataChanges Then
                Exit Sub
            End If

            For Each row As DataRow In BusinessObject.CurrentDataTable.Select("", "", DataViewRowState.ModifiedCurrent Or DataViewRowState.Deleted)
                Dim key As String = String.Join(",", Array.ConvertAll(BusinessObject.GetPrimaryKeyValue(row).GetValues(), Function(value) Convert.ToString(value)))
                If row.RowState = DataRowState.Deleted Then
                    InsertAuditRecord(BusinessObject, key, "D", Nothing, Nothing, Nothing)
                Else
                    For Each column As DataColumn In row.Table.Columns
                        If Not Object.Equals(row(column, DataRowVersion.Original), row(column, DataRowVersion.Current)) Then
                            InsertAuditRecord(BusinessObject, key, "U", column.ColumnName, row(column, DataRowVersion.Original), row(column, DataRowVersion.Current))
                        End If
                    Next
                End If
            Next
        End Sub

        Private Shared Sub InsertAuditRecord(ByVal BusinessObject As BusinessLayer, ByVal PrimaryKey As String, ByVal Action As String, ByVal FieldName As String, ByVal OldValue As Object, ByVal NewValue As Object)
            Dim source As DbDataSourceItem = DataLayer.DataSources(BusinessObject.DataSourceKey)
            Using command As DbCommand = source.CreateCommand("INSERT INTO " & AuditTableName & " (TableName, PrimaryKey, Action, FieldName, OldValue, NewValue, UserName, ChangedOn) " &
                                                              "VALUES (@TableName, @PrimaryKey, @Action, @FieldName, @OldValue, @NewValue, @UserName, @ChangedOn)")
                AddParameter(command, "@TableName", BusinessObject.TableNameAndSchema)
                AddParameter(command, "@PrimaryKey", PrimaryKey)
                AddParameter(command, "@Action", Action)
                AddParameter(command, "@FieldName", FieldName)
                AddParameter(command, "@OldValue", If(OldValue Is Nothing OrElse OldValue Is DBNull.Value, Nothing, Convert.ToString(OldValue)))
                AddParameter(command, "@NewValue", If(NewValue Is Nothing OrElse NewValue Is DBNull.Value, Nothing, Convert.ToString(NewValue)))
                AddParameter(command, "@UserName", Environment.UserName)
                AddParameter(command, "@ChangedOn", DateTime.Now)
                source.ExecuteNonQuery(command)
            End Using
        End Sub

        Private Shared Sub AddParameter(ByVal Command As DbCommand, ByVal Name As String, ByVal Value As Object)
            Dim param As DbParameter = Command.CreateParameter()
            param.ParameterName = Name
            param.Value = If(Value, DBNull.Value)
            Command.Parameters.Add(param)
        End Sub
    End Class
End Namespace
