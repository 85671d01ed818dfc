-- OCP outputs per station (added with Stations.OCPSettings in 5.00038). No SQL in the code reads or writes this table,
-- so it holds only an identity key and the station; the OCP connection itself is kept in the station settings.
IF OBJECT_ID(N'[dbo].[OcpOutputs]', N'U') IS NULL
CREATE TABLE [dbo].[OcpOutputs] (
    [Reference] int IDENTITY(1,1) NOT NULL,
    [StationId] int NULL,
    CONSTRAINT [PK_OcpOutputs] PRIMARY KEY CLUSTERED ([Reference])
);
