-- The tables of the two business objects: a column for each field that is not a link, and the
-- indexes that their index attributes name.
CREATE TABLE EREMPLOYEE (
    ID serial PRIMARY KEY,
    SYS_FLAGS integer,
    RECORD_STATE varchar(1),
    TS timestamp,
    TOWN_COUNTY varchar(127),
    SURNAME varchar(127),
    STREET varchar(127),
    RIGHTTOSIGN boolean,
    REGION varchar(127),
    POSTCODE varchar(127),
    PHONE varchar(127),
    IDENTITYCODE varchar(127),
    IDENTITYCARD varchar(127),
    IDCARDNO varchar(127),
    FIRSTNAME varchar(127),
    FILELINK varchar(255),
    FAX varchar(127),
    EXPORTCODE varchar(127),
    E_MAIL varchar(127),
    DXCODE varchar(127),
    CONTACTPHONE varchar(127),
    CODE varchar(127),
    CELLULAR varchar(127),
    IDSAFFILE integer
);
CREATE UNIQUE INDEX U_EREmployee_DXCODE ON EREMPLOYEE (DXCODE);
CREATE UNIQUE INDEX U_EREmployee_CODE ON EREMPLOYEE (CODE);
CREATE INDEX I_EREmployee_IDSAFFILE ON EREMPLOYEE (IDSAFFILE);

CREATE TABLE EREMPLOYEECAT (
    ID serial PRIMARY KEY,
    SYS_FLAGS integer,
    RECORD_STATE varchar(1),
    TS timestamp,
    NAME varchar(127),
    DXCODE varchar(127),
    CODE varchar(127),
    CATEGORY varchar(127)
);
CREATE UNIQUE INDEX U_EREmployeeCat_DXCODE ON EREMPLOYEECAT (DXCODE);
CREATE UNIQUE INDEX U_EREmployeeCat_CODE ON EREMPLOYEECAT (CODE);

CREATE TABLE EREMPLOYEECATREL (
    ID serial PRIMARY KEY,
    IDEREMPLOYEECAT integer,
    IDEREMPLOYEE integer
);
