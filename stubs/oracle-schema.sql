-- Stand-in database for the Oracle parts: the schemas scott and app_user that they reach through the
-- Oracle.DataAccess stand-in, in MariaDB with sql_mode=ORACLE. Load it as MariaDB's root:
--   mysql < stubs/oracle-schema.sql
-- It drops and recreates both schemas. thelobtab, insert_clob and get_clob are not here: 008 creates them.
CREATE USER IF NOT EXISTS odp@localhost;
DROP DATABASE IF EXISTS scott;
DROP DATABASE IF EXISTS app_user;
CREATE DATABASE scott;
CREATE DATABASE app_user;
GRANT ALL ON scott.* TO odp@localhost;
GRANT ALL ON app_user.* TO odp@localhost;
SET sql_mode=ORACLE;

USE scott;
CREATE TABLE emp (EMPNO NUMBER(4) PRIMARY KEY, ENAME VARCHAR2(10), JOB VARCHAR2(9),
                  SAL NUMBER(7,2), COMM NUMBER(7,2), DEPTNO NUMBER(2));
INSERT INTO emp VALUES (7369, 'SMITH', 'CLERK', 800, NULL, 20), (7499, 'ALLEN', 'SALESMAN', 1600, 300, 30),
  (7521, 'WARD', 'SALESMAN', 1250, 500, 30), (7782, 'CLARK', 'MANAGER', 2450, NULL, 10),
  (7839, 'KING', 'PRESIDENT', 5000, NULL, 10), (7934, 'MILLER', 'CLERK', 1300, NULL, 10);

DELIMITER //
CREATE PACKAGE Employees AS
  PROCEDURE GetEmpRecords(indeptno IN NUMBER, p_errorcode OUT NUMBER);
END;
//
-- MariaDB has no ref cursors: the two result sets stand for p_cursor and j_cursor, in that order.
CREATE PACKAGE BODY Employees AS
  PROCEDURE GetEmpRecords(indeptno IN NUMBER, p_errorcode OUT NUMBER) AS
  BEGIN
    SELECT * FROM emp WHERE deptno = indeptno ORDER BY empno;
    SELECT JOB FROM emp WHERE deptno = indeptno ORDER BY empno;
    p_errorcode := 0;
  END;
END;
//
-- Built into Oracle.
CREATE FUNCTION empty_clob RETURN CLOB AS BEGIN RETURN ''; END;
//
DELIMITER ;

USE app_user;
CREATE TABLE emp AS SELECT * FROM scott.emp;
ALTER TABLE emp ADD PRIMARY KEY (EMPNO);
CREATE TABLE bonuses (empno NUMBER(4), bonus NUMBER(9,2));
