-- The example's company database, named by [Conexao0] Banco.
CREATE TABLE CadEmp (
    Codigo int NOT NULL PRIMARY KEY,
    EmpCgc varchar(18) NULL
)
GO
INSERT INTO CadEmp (Codigo, EmpCgc) VALUES (1, '12.345.678/0001-99')
GO
