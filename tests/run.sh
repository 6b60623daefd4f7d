#!/usr/bin/env bash
# The README's test command: starts PostgreSQL (with a small assets table) and an FTP server on
# loopback, writes a settings file and the Assets query into a fresh home folder, builds, and runs
# the tests under Mono and Xvfb with that folder as <Documents>.
set -e
cd "$(dirname "$0")/.."
DATA="$(mktemp -d)"
FTPPORT="${FTPPORT:-2121}"

service postgresql start
runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 <<'SQL'
DROP DATABASE IF EXISTS telvenix;
DROP ROLE IF EXISTS telvenix;
CREATE ROLE telvenix LOGIN PASSWORD 'telvenix';
CREATE DATABASE telvenix OWNER telvenix;
SQL
PGPASSWORD=telvenix psql -q -h 127.0.0.1 -U telvenix telvenix <<'SQL'
CREATE TABLE assets (foid text, x float8, y float8, name text, kind text);
INSERT INTO assets VALUES ('A1', 1.5, 2.5, 'Pump', 'water'), ('A2', 3, 4, 'Valve', 'gas'), ('A3', 5, 6, 'Hydrant', 'water');
SQL

mkdir -p "$DATA/ftp/surrey" "$DATA/Daldarix/Desktop Data/Queries"
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$FTPPORT" -w -d "$DATA/ftp" -u telvenix -P telvenix > "$DATA/ftp.log" 2>&1 &
FTPPID=$!
trap 'kill $FTPPID' EXIT
sleep 1; kill -0 $FTPPID  # the FTP server is up (its port was free)

cat > "$DATA/Daldarix/Desktop Data/telveNix.cfg" <<CFG
EXTERNALDATA=Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=telvenix;Uid=telvenix;Pwd=telvenix
FTPHOST=127.0.0.1
FTPPORT=$FTPPORT
FTPUSER=telvenix
FTPPASSWORD=telvenix
CFG
echo "SELECT foid, x, y, name, kind FROM assets ORDER BY foid" > "$DATA/Daldarix/Desktop Data/Queries/Assets.SQL"

dotnet build tests
HOME="$DATA" MONO_IOMAP=all xvfb-run -a dotnet test tests --no-build "$@"
