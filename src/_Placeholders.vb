' TEMPORARY compile-only placeholders for types that two other issues write (data source: issue 3; services: issue 4). The real types replace this whole file at merge.
Imports System.Collections.Specialized
Imports System.Data.Common
Imports Microsoft.Data.SqlClient

Namespace Data

    Public Class DbDataSourceItem
        Public ReadOnly Property IsAvailable() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property SupportsIncrementalBlobRetrieval() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Transactions() As Dictionary(Of String, DbTransaction)
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub AddToTransactionTables(ByVal TransactionKey As String, ByVal Table As DataTable)
            Throw New NotImplementedException()
        End Sub
        Public Sub EndUpdateCommandCaching(ByVal Table As DataTable, ByVal Transactional As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Function UpdateRow(ByVal QueryInfo As QueryInformation, ByVal Row As DataRow, ByVal ConcurrencyHandler As Func(Of DataRow, ConcurrencyExceptionHandlingOptions), ByVal RowErrorHandler As Action(Of DataRow, String)) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function CreateDbCommand(ByVal QueryInfo As QueryInformation) As DbCommand
            Throw New NotImplementedException()
        End Function
        Public Function ExecuteNonQuery(ByVal Statement As String) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function ExecuteNonQuery(ByVal Command As DbCommand) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function ExecuteNonQuery(ByVal QueryInfo As QueryInformation) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function ExecuteScalar(ByVal Statement As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Function ExecuteScalar(ByVal Command As DbCommand) As Object
            Throw New NotImplementedException()
        End Function
        Public Function ExecuteScalar(ByVal QueryInfo As QueryInformation) As Object
            Throw New NotImplementedException()
        End Function
        Public Function ExecuteStoredProcedure(ByVal SprocName As String, ByVal ExecutionType As DbCommandExecutionType, ByVal Parameters() As DbParameter) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetDataTable(ByVal Statement As String, ByVal OnChange As OnChangeEventHandler) As DataTable
            Throw New NotImplementedException()
        End Function
        Public Function GetDataTable(ByVal Command As DbCommand, ByVal OnChange As OnChangeEventHandler) As DataTable
            Throw New NotImplementedException()
        End Function
        Public Function GetDataTable(ByVal QueryInfo As QueryInformation, ByVal OnChange As OnChangeEventHandler) As DataTable
            Throw New NotImplementedException()
        End Function
        Public Sub TransactionBegin(ByVal TransactionKey As String, ByVal IsoLevel As IsolationLevel)
            Throw New NotImplementedException()
        End Sub
        Public Sub TransactionRollback(ByVal TransactionKey As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub TransactionCommit(ByVal TransactionKey As String)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class DataSourceCollection
        Public Function ContainsKey(ByVal DataSourceKey As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Default Public ReadOnly Property Item(ByVal DataSourceKey As String) As DbDataSourceItem
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public NotInheritable Class DataBasics
        Public Shared ReadOnly Property DataSources() As DataSourceCollection
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Shared Function CompareArray(ByVal Array1 As Array, ByVal Array2 As Array) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function CompareDateTime(ByVal Date1 As Date, ByVal Date2 As Date) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Shared Function GetSystemTypeDefaultValue(ByVal SystemType As Type) As Object
            Throw New NotImplementedException()
        End Function
        Public Shared Sub InitializeNewRow(ByVal Row As DataRow, ByVal ExcludeFields As StringCollection, ByVal FieldNativeDbTypes As Dictionary(Of String, Integer))
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class QueryInformation
        Public Sub New()
            Throw New NotImplementedException()
        End Sub
        Public Property QueryType As QueryTypeOptions
        Public Property TableName As String
        Public Property TableSchema As String
        Public Property OracleSequenceName As String
        Public Property ShouldNativeDbTypesBeConverted As Boolean
        Public Property UseStoredProcedure As Boolean
        Public Property StoredProcedureName As String
        Public Property StoredProcedureParameterPrefix As String
        Public Property ConcurrencyType As ConcurrencyTypeOptions
        Public ReadOnly Property Fields As List(Of String)
        Public ReadOnly Property RowVersionFields As List(Of String)
        Public ReadOnly Property WhereStatements As List(Of WhereStatement)
        Public Property PrimaryKeyFields As String()
        Public Property PrimaryKeyFieldIsAutoInc As Boolean
        Public Property PrimaryKeyFieldIsUpdatable As Boolean
        Public Property FieldDbTypes As Dictionary(Of String, DbType)
        Public Property FieldLengths As Dictionary(Of String, Integer)
        Public Property FieldNativeDbTypes As Dictionary(Of String, Integer)
        Public Property IsTransactional As Boolean
        Public Property TransactionKey As String
    End Class

    Public Enum QueryTypeOptions
        [Select]
        Insert
        Update
        Delete
    End Enum

    Public Class WhereStatement
        Public Sub New(ByVal Fields As String(), ByVal Values As ArrayList, ByVal WhereType As WhereStatementTypeOptions)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Values As ArrayList
    End Class

    Public Enum WhereStatementTypeOptions
        Equal
        [In]
        IsInNumericList
        PrimaryKeyEquals
    End Enum

    Public Enum ConcurrencyTypeOptions
        None
        OptimisticAllFields
        OptimisticRowVersion
        OptimisticTimestamp
    End Enum

    Public Enum ConcurrencyExceptionHandlingOptions
        Cancel
        AcceptServerData
        ResaveLocalData
    End Enum

    Public Enum DbCommandExecutionType
        NonQuery
    End Enum

    Public Class DataLayerException
        Inherits Exception
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    Public Class DataLayerSavingException
        Inherits Exception
        Public Shared Function CreateNew(ByVal Errors As DataLayerSaveErrorCollection) As DataLayerSavingException
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class DataLayerSaveError
        Public Sub New(ByVal Ex As Exception, ByVal ErrorType As DataLayerSaveErrorTypeOptions, ByVal LocalRow As DataRow, ByVal ServerRow As DataRow)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class DataLayerSaveErrorCollection
        Public Sub Add(ByVal Item As DataLayerSaveError)
            Throw New NotImplementedException()
        End Sub
        Public Sub Clear()
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Count() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Enum DataLayerSaveErrorTypeOptions
        Exception
        RowConcurrencyFailedNoEvent
        RowConcurrencyFailedNotExists
        RowConcurrencyFailedValueMismatch
    End Enum

End Namespace

Namespace Security

    Public NotInheritable Class SecurityBasics
        Public Shared ReadOnly Property CurrentUser() As PlaceholderUser
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Shared ReadOnly Property DefaultBlockedMsg() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Shared ReadOnly Property DefaultBlockedMsgKey() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Shared ReadOnly Property BlockedReplacementCharacter() As Char
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Shared ReadOnly Property BlockedReplacementRegex() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class PlaceholderUser
        Public Function GetPermission(ByVal PermissionKey As String) As PermissionInfo
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class PermissionInfo
        Public ReadOnly Property Action() As PermissionAction
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property DenyAction() As DeniedActions
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property BlockedMessageOrKey() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Enum PermissionAction
        Grant
        Deny
        Allow
        AllowInput
        DeniedFull
        DeniedReadOnly
    End Enum

    Public Enum DeniedActions
        FailSilently
        FailWithLogging
        FailWithCustomMessage
        FailWithCustomMessageKey
        Message
        Localization
        Asterisk
    End Enum

End Namespace

Namespace UI

    Public NotInheritable Class Localization
        Public Shared Function RetrieveTextValue(ByVal Key As String) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Function RetrieveTextValue(ByVal Key As String, ByVal DefaultText As String) As String
            Throw New NotImplementedException()
        End Function
        Public Shared Sub SetLocalizationOnControl(ByVal Control As ILocalizable)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface ILocalizable
    End Interface

End Namespace

Namespace Messaging

    Public Enum MessageFunctionType
        Button1
        Button2
        Button3
        Button4
    End Enum

    Public Enum MessageFunction
        Ok
        NoYes
        NoYesCancel
    End Enum

    Public Enum MessagingIcon
        Question
        Warning
    End Enum

    Public Enum MessagingSounds
        Question
        Warning
    End Enum

    Public Enum MessageWidthSize
        Wide
    End Enum

    Public Enum MessageHeightSize
        Tall
    End Enum

    Public Class MessageItem
        Public Property Title As String
        Public Property Text As String
        Public Property MessageIcon As MessagingIcon
        Public Property MessageFunctionality As MessageFunction
        Public Property MessageWidth As MessageWidthSize
        Public Property MessageHeight As MessageHeightSize
        Public Property MessageSound As MessagingSounds
    End Class

    Public NotInheritable Class MessageForm
        Public Shared Function ShowMessage(ByVal Message As String) As MessageFunctionType
            Throw New NotImplementedException()
        End Function
        Public Shared Function ShowMessage(ByVal Item As MessageItem) As MessageFunctionType
            Throw New NotImplementedException()
        End Function
        Public Shared Function ShowMessage(ByVal Title As String, ByVal Message As String, ByVal SubMessage As String, ByVal Functionality As MessageFunction, ByVal Icon As MessagingIcon, ByVal Sound As MessagingSounds, Optional ByVal Unknown7 As Integer = 0) As MessageFunctionType
            Throw New NotImplementedException()
        End Function
        Public Shared Function ShowMessageByKey(ByVal MessageKey As String, ByVal ParamArray ReplacementValues() As Object) As MessageFunctionType
            Throw New NotImplementedException()
        End Function
    End Class

    Public NotInheritable Class InfoBox
        Public Shared Sub ErrorBox(ByVal Title As String, ByVal Message As String, ByVal Owner As System.Windows.Forms.IWin32Window)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace

Namespace Win32

    Public Class RegistryRepository
        Public Property RegistryKey() As String
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Function ReadInt32(ByVal ValueName As String, ByVal DefaultValue As Integer) As Integer
            Throw New NotImplementedException()
        End Function
        Public Sub WriteValue(ByVal ValueName As String, ByVal Value As Object)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
