-- Hyper-V This! database schema (SQL Server). Run it inside the HyperVThis database.
-- Every cluster's rows go with it: the child tables cascade on delete from Clusters.

CREATE TABLE Clusters (
    ClusterID      INT IDENTITY(1,1) PRIMARY KEY,
    ClusterName    NVARCHAR(100) NOT NULL,
    ClusterFQDN    NVARCHAR(255) NOT NULL,
    Description    NVARCHAR(500) NULL,
    IsActive       BIT NOT NULL DEFAULT 1,
    LastConnected  DATETIME NULL,
    LastPollStatus NVARCHAR(MAX) NULL
);

CREATE TABLE Nodes (
    NodeID        INT IDENTITY(1,1) PRIMARY KEY,
    ClusterID     INT NOT NULL REFERENCES Clusters(ClusterID) ON DELETE CASCADE,
    NodeName      NVARCHAR(100) NOT NULL,
    NodeFQDN      NVARCHAR(255) NULL,
    State         NVARCHAR(50) NULL,
    CPUUsagePct   DECIMAL(5,2) NULL,
    MemoryTotalGB DECIMAL(10,2) NULL,
    MemoryUsedGB  DECIMAL(10,2) NULL,
    MemoryFreePct DECIMAL(5,2) NULL,
    UptimeSeconds BIGINT NULL,
    OSVersion     NVARCHAR(100) NULL,
    LastSeen      DATETIME NULL
);

CREATE TABLE VirtualMachines (
    VMID             INT IDENTITY(1,1) PRIMARY KEY,
    ClusterID        INT NOT NULL REFERENCES Clusters(ClusterID) ON DELETE CASCADE,
    VMGUID           NVARCHAR(100) NOT NULL,
    VMName           NVARCHAR(255) NULL,
    CurrentNodeName  NVARCHAR(100) NULL,
    State            NVARCHAR(50) NULL,
    CPUUsagePct      DECIMAL(5,2) NULL,
    MemoryAssignedGB DECIMAL(10,2) NULL,
    NumCPU           INT NULL,
    Generation       INT NULL,
    LastUpdated      DATETIME NULL
);

CREATE TABLE VMMovementLog (
    MovementID     INT IDENTITY(1,1) PRIMARY KEY,
    ClusterID      INT NOT NULL REFERENCES Clusters(ClusterID) ON DELETE CASCADE,
    VMGUID         NVARCHAR(100) NULL,
    VMName         NVARCHAR(255) NULL,
    SourceNodeName NVARCHAR(100) NULL,
    DestNodeName   NVARCHAR(100) NULL,
    MovementType   NVARCHAR(50) NULL,
    DetectedAt     DATETIME NOT NULL DEFAULT GETDATE(),
    Notes          NVARCHAR(MAX) NULL
);

CREATE TABLE CSVVolumes (
    CSVID         INT IDENTITY(1,1) PRIMARY KEY,
    ClusterID     INT NOT NULL REFERENCES Clusters(ClusterID) ON DELETE CASCADE,
    VolumeName    NVARCHAR(255) NOT NULL,
    VolumePath    NVARCHAR(500) NULL,
    OwnerNodeName NVARCHAR(100) NULL,
    State         NVARCHAR(50) NULL,
    TotalSizeGB   DECIMAL(12,2) NULL,
    UsedSizeGB    DECIMAL(12,2) NULL,
    FreeSizeGB    DECIMAL(12,2) NULL,
    FreeSpacePct  DECIMAL(5,2) NULL,
    LastUpdated   DATETIME NULL
);

CREATE TABLE AlertLog (
    AlertID        INT IDENTITY(1,1) PRIMARY KEY,
    ClusterID      INT NOT NULL REFERENCES Clusters(ClusterID) ON DELETE CASCADE,
    Severity       NVARCHAR(20) NOT NULL,
    AlertType      NVARCHAR(50) NOT NULL,
    EntityName     NVARCHAR(255) NULL,
    Message        NVARCHAR(MAX) NULL,
    FiredAt        DATETIME NOT NULL DEFAULT GETDATE(),
    AcknowledgedAt DATETIME NULL,
    AcknowledgedBy NVARCHAR(100) NULL,
    IsResolved     BIT NOT NULL DEFAULT 0
);

CREATE TABLE NodeMetricsHistory (
    HistoryID     INT IDENTITY(1,1) PRIMARY KEY,
    ClusterID     INT NOT NULL REFERENCES Clusters(ClusterID) ON DELETE CASCADE,
    NodeName      NVARCHAR(100) NOT NULL,
    CPUUsagePct   DECIMAL(5,2) NULL,
    MemoryUsedPct DECIMAL(5,2) NULL,
    MemoryTotalGB DECIMAL(10,2) NULL,
    VMCount       INT NULL,
    RecordedAt    DATETIME NOT NULL DEFAULT GETDATE()
);

CREATE TABLE RCAFindings (
    FindingID      INT IDENTITY(1,1) PRIMARY KEY,
    ClusterID      INT NOT NULL REFERENCES Clusters(ClusterID) ON DELETE CASCADE,
    Scenario       NVARCHAR(50) NOT NULL,
    EntityName     NVARCHAR(255) NULL,
    EventTime      DATETIME NOT NULL,
    Headline       NVARCHAR(500) NULL,
    ProbableCause  NVARCHAR(MAX) NULL,
    Confidence     NVARCHAR(20) NULL,
    Severity       NVARCHAR(20) NULL,
    Narrative      NVARCHAR(MAX) NULL,
    IsAcknowledged BIT NOT NULL DEFAULT 0,
    AcknowledgedAt DATETIME NULL,
    AcknowledgedBy NVARCHAR(100) NULL
);

CREATE TABLE AppSettings (
    SettingKey   NVARCHAR(100) NOT NULL PRIMARY KEY,
    SettingValue NVARCHAR(MAX) NULL,
    LastModified DATETIME NULL
);

INSERT INTO AppSettings (SettingKey, SettingValue, LastModified) VALUES (N'PollIntervalSeconds', N'30', GETDATE());
