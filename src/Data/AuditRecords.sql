-- The table Auditor.InsertAuditRecords writes: one record per changed field of an updated row
-- (Action U) and one per deleted row (Action D).
CREATE TABLE [dbo].[AuditRecords] (
    [TableName] NVARCHAR(256) NOT NULL,
    [PrimaryKey] NVARCHAR(256) NOT NULL,
    [Action] NCHAR(1) NOT NULL,
    [FieldName] NVARCHAR(128) NULL,
    [OldValue] NVARCHAR(4000) NULL,
    [NewValue] NVARCHAR(4000) NULL,
    [UserName] NVARCHAR(256) NOT NULL,
    [ChangedOn] DATETIME NOT NULL
)
