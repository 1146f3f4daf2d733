-- Local store of the queue messages (SQL Server Compact, QueueLocal.sdf): the QUEUE_MQ table that
-- Reposiciones_DAO.TraerDataSqlCompact reads and ActualizaSqlCompact / ReenviarSqlCompact update.
-- Applied when the store is created (see stubs/SqlServerCe).
CREATE TABLE [QUEUE_MQ] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [queue] nvarchar(100) NULL,
    [IDECOMMERCE] nvarchar(50) NULL,
    [IDORDER] bigint NULL,
    [fecha] datetime NULL,
    [tipo] nvarchar(50) NULL,
    [group] nvarchar(50) NULL,
    [txt] ntext NULL,
    [idqueue] int NULL,
    [estado] nvarchar(20) NULL,
    [MAQUINA] nvarchar(100) NULL,
    [validado] nvarchar(2) NULL
);
