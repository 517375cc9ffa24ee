-- Schema of UI.ZenroVan.Web: plain DDL that SQL Server and PostgreSQL both take.
CREATE TABLE actAccSubjectKind (
    askCodeVer smallint NOT NULL,
    askDepCode varchar(10) NOT NULL,
    askPlanCode varchar(20) NOT NULL,
    askOulCode varchar(20) NOT NULL,
    askAccKind varchar(10) NOT NULL,
    askPlanCodePN varchar(10),
    askOulCodePN varchar(10),
    askOrderNo smallint,
    PRIMARY KEY (askCodeVer, askDepCode, askPlanCode, askOulCode, askAccKind)
);
CREATE TABLE codDepartName (
    dptCode varchar(10) NOT NULL PRIMARY KEY,
    dptName varchar(50)
);
CREATE TABLE codAccKindName (
    accKind varchar(10) NOT NULL PRIMARY KEY,
    accKindName varchar(50)
);
CREATE TABLE codBgtSource (
    codCodeVer smallint NOT NULL,
    bgsCode varchar(10) NOT NULL,
    bgsName varchar(50),
    PRIMARY KEY (codCodeVer, bgsCode)
);
CREATE TABLE codPlanCode (
    codCodeVer smallint NOT NULL,
    plnPlanCode varchar(20) NOT NULL,
    plnPlanName varchar(100),
    plnLevel smallint,
    plnCreateDate varchar(10),
    plnStopFlag varchar(1),
    plnStopDate varchar(10),
    PRIMARY KEY (codCodeVer, plnPlanCode)
);
CREATE TABLE codOutlayCode (
    codCodeVer smallint NOT NULL,
    oulOutlayCode varchar(20) NOT NULL,
    oulOutlayName varchar(100),
    oulLevel smallint,
    oulCreateDate varchar(10),
    oulStopFlag varchar(1),
    oulStopDate varchar(10),
    PRIMARY KEY (codCodeVer, oulOutlayCode)
);
CREATE TABLE codPlanOutlay (
    codCodeVer smallint NOT NULL,
    plnPlanCode varchar(20) NOT NULL,
    oulOutlayCode varchar(20) NOT NULL,
    PRIMARY KEY (codCodeVer, plnPlanCode, oulOutlayCode)
);
CREATE TABLE actMain (
    acmYear smallint NOT NULL,
    acmNo varchar(10) NOT NULL,
    acmKind varchar(1),
    acmWordNum varchar(20),
    acmBgtUnitNo varchar(10),
    acmWorkUnitNo varchar(10),
    acmWorkUserNo varchar(20),
    acmMemo varchar(200),
    acmMoney numeric(14, 2),
    acmPassFlag varchar(1),
    PRIMARY KEY (acmYear, acmNo)
);
CREATE TABLE actVisa (
    acmYear smallint NOT NULL,
    acmNo varchar(10) NOT NULL,
    acvBgtSourceCode varchar(10),
    acvAccKind varchar(10),
    acvBgtDepCode varchar(10),
    acvPlanCode varchar(20),
    acvOutlayCode varchar(20),
    acvOutlayYear smallint,
    acvAdjustMoney numeric(14, 2)
);
CREATE TABLE sysMenu (
    mnuID varchar(50) NOT NULL PRIMARY KEY,
    mnuName varchar(50)
);
