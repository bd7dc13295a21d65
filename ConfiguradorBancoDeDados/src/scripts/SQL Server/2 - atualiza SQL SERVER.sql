-- Runs after every creation and on each update: each statement leaves an up-to-date
-- database unchanged.

-- The code expects exactly one registro_sistema_config row. The system user's row is the one-row
-- source, so the statement also suits SQL Server CE, which runs this script too.
INSERT INTO registro_sistema_config (quantidade_pessoas) SELECT 0 FROM usuarios WHERE id = 1 AND NOT EXISTS (SELECT 1 FROM registro_sistema_config);
