-- The example company's row in the central database.
INSERT INTO Clientes (CNPJ, Ativo, FazBackup) VALUES ('12345678000199', 1, 0)
GO
