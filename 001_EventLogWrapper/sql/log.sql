-- Table log of database Axidlog, into which clsEventLog.LogEvents copies the CMAX event log.
CREATE TABLE log (
    [time] datetime,
    [object] nvarchar(255),
    action nvarchar(4000),
    [type] nvarchar(50),
    location nvarchar(255),
    msgNo bigint
);
