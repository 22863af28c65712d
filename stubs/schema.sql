-- Stand-in: the tables of the other modules that the business objects reach, and the server's
-- option, log and translation tables with a text for each key the business objects translate.
CREATE TABLE WRPERSON (ID serial PRIMARY KEY, IDEREMPLOYEE integer, IDWORKER integer, CODE varchar(127), DXCODE varchar(127));
CREATE TABLE WRPERSONTIMESHEET (ID serial PRIMARY KEY, IDWRPERSON integer, IDWORKER integer);
CREATE TABLE WRPERSONACCOUNT (ID serial PRIMARY KEY, IDWRPERSON integer, IDWORKER integer);
CREATE TABLE WRPERSONHOLDBACK (ID serial PRIMARY KEY, IDWRPERSON integer, IDWORKER integer);
CREATE TABLE GRCOMMENT (ID serial PRIMARY KEY, IDEREMPLOYEE integer);
CREATE TABLE GDOCUMENT (ID serial PRIMARY KEY, IDWORKER integer, IDEREMPLOYEE integer);
CREATE TABLE SAFUSER (ID serial PRIMARY KEY, IDEREMPLOYEE integer);
CREATE TABLE SAFFILE (ID serial PRIMARY KEY);

CREATE TABLE SAFOPTION (SECTION varchar(127), NAME varchar(127), VALUE varchar(255), PRIMARY KEY (SECTION, NAME));
CREATE TABLE SAFLOG (ID serial PRIMARY KEY, ACTION integer, SAFTYPE varchar(127), IDRECORD integer,
                     DESCRIPTION varchar(255), CODE varchar(127), TS timestamp DEFAULT now());
CREATE TABLE SAFTRANSLATION (NAME varchar(127) PRIMARY KEY, VALUE varchar(255));
INSERT INTO SAFTRANSLATION (NAME, VALUE) VALUES
    ('Code', 'Code'),
    ('IdentityCode', 'Identity code'),
    ('Err_MustHaveAValue', ' must have a value'),
    ('Err_MustBeUnique', 'must be unique'),
    ('Err_DeleteEmployee', 'The employee is linked to a payroll person and cannot be deleted'),
    ('Err_CatName', 'Employee category:'),
    ('Err_CatRel', 'a related employee does not exist');
