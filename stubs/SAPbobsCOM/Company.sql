-- The company database of the DI API stand-in: the tables SAP Business One fills for every company
-- and the add-on reads, as a new company has them. @CompanyName is the stand-in's company name.

-- Company details: one row.
CREATE TABLE OADM (
    CompnyName TEXT,
    MainCurncy TEXT,
    SysCurrncy TEXT,
    Country TEXT,
    RevOffice TEXT,
    Manager TEXT,
    DecSep TEXT,
    SumDec INTEGER,
    DateFormat TEXT,
    DateSep TEXT,
    PriceSys TEXT,
    NewAcctDe TEXT,
    MltpBrnchs TEXT,
    ExcelPath TEXT
);
INSERT INTO OADM VALUES (@CompanyName, 'CLP', 'CLP', 'CL', '', '', ',', 0, '1', '/', 'N', 'N', 'N', '');

-- Company settings: one row.
CREATE TABLE CINF (
    EnbSgmnAct TEXT,
    DocNmMtd TEXT
);
INSERT INTO CINF VALUES ('N', 'N');

-- Branches and the users' branches: none while branches are off.
CREATE TABLE OBPL (
    BPLId INTEGER,
    BPLName TEXT,
    Disabled TEXT
);
CREATE TABLE USR6 (
    UserCode TEXT,
    BPLId INTEGER
);
