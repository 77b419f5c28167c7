#!/usr/bin/env bash
# Builds the program and starts it against a new sample catalog made from stubs/catalog.sql, with
# the capture system's registry key in a Mono registry folder beside it. BATCH_STORAGE_OPTION=0
# starts it with file storage: one database file a batch in the catalog's BatchDB folder.
set -eu
cd "$(dirname "$0")"
dotnet build src -c Release -nologo -v q
data=${KC_SAMPLE_DIR:-$PWD/sample}
rm -rf "$data"
mkdir -p "$data/BatchDB"
sqlite3 "$data/ACSystem.db" < stubs/catalog.sql
for id in $(sqlite3 "$data/ACSystem.db" "SELECT BatchID FROM Batch;"); do
    cp "$data/ACSystem.db" "$data/BatchDB/$(printf %08X "$id")"
done
key="$data/registry/LocalMachine/software/kofax image products/ascent capture/3.0"
mkdir -p "$key"
cat > "$key/values.xml" <<EOF
<values>
<value name="ServerPath" type="string">$data</value>
<value name="exepath" type="string">$PWD/stubs/bin/Release/net48</value>
<value name="BatchStorageOption" type="int">${BATCH_STORAGE_OPTION:-1}</value>
</values>
EOF
export MONO_REGISTRY_PATH="$data/registry"
run=(mono src/bin/Release/net48/KCBatchRemovalandExportUtility.exe)
[ -n "${DISPLAY:-}" ] || run=(xvfb-run -a -s "-screen 0 1024x768x24" "${run[@]}")
exec "${run[@]}"
