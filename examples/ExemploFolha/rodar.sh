#!/usr/bin/env bash
# Runs the library's example (after `bash .ci/setup`): builds it, makes a new Firebird database
# /tmp/exemplo_folha.fdb with the configurator's scripts and runs the example on the
# conexao_db.ini beside this file, which points at that database (SYSDBA/masterkey).
set -euo pipefail
cd "$(dirname "$0")/../.."
dotnet build examples/ExemploFolha -nologo -v q
rm -f /tmp/exemplo_folha.fdb
echo "create database 'localhost:/tmp/exemplo_folha.fdb' default character set WIN1252;" | isql-fb -q -user SYSDBA -password masterkey
for s in "1 - criacao" "2 - atualiza"; do
  isql-fb -q -b -user SYSDBA -password masterkey -i "ConfiguradorBancoDeDados/src/scripts/Firebird/$s FIREBIRD.sql" localhost:/tmp/exemplo_folha.fdb
done
MONO_IOMAP=all LANG=pt_BR.UTF-8 mono examples/ExemploFolha/bin/Debug/net48/ExemploFolha.exe examples/ExemploFolha/conexao_db.ini
