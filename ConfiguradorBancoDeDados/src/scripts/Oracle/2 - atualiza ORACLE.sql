-- Runs after every creation and on each update: each statement leaves an up-to-date
-- database unchanged.

-- The code expects exactly one registro_sistema_config row.
INSERT INTO registro_sistema_config (quantidade_pessoas) SELECT 0 FROM dual WHERE NOT EXISTS (SELECT 1 FROM registro_sistema_config);
