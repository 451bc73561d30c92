-- The gender database that TiTaN.Gender calls. Run once on a SQL Server, for example:
-- sqlcmd -E -i src/TiTaN/Gender.sql
CREATE DATABASE gender
GO
USE gender
GO
CREATE TABLE Gender (
    Genderid int NOT NULL CONSTRAINT PK_Gender PRIMARY KEY,
    Gender nvarchar(50) NULL,
    Notes nvarchar(255) NULL
)
GO
INSERT INTO Gender (Genderid, Gender) VALUES (1, N'male')
INSERT INTO Gender (Genderid, Gender) VALUES (2, N'female')
GO
CREATE PROCEDURE spGenderSelectAll AS
SELECT Genderid, Gender, Notes FROM Gender
GO
CREATE PROCEDURE spGenderInsert @Genderid int, @Gender nvarchar(50), @Notes nvarchar(255) AS
INSERT INTO Gender (Genderid, Gender, Notes) VALUES (@Genderid, @Gender, @Notes)
GO
CREATE PROCEDURE spGenderUpdate @Genderid int, @Gender nvarchar(50), @Notes nvarchar(255) AS
UPDATE Gender SET Gender = @Gender, Notes = @Notes WHERE Genderid = @Genderid
GO
CREATE PROCEDURE spGenderDelete @Genderid int AS
DELETE FROM Gender WHERE Genderid = @Genderid
GO
