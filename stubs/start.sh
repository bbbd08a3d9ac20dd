#!/usr/bin/env bash
# Start script: plays the newsroom system's part and starts the program as its users do.
#   bash stubs/start.sh /PROFILE=Sample /STORYID=1001 /DATABASE=News [/AUDIO=file.wav] [/DEBUG]
# It writes the profile's folders into Mono's emulated registry, starts the stand-ins (NewsServer:
# SQL Server and web endpoint; pyftpdlib: FTP server), runs App.exe on $DISPLAY (or on an Xvfb of
# its own) and stops what it started when the program exits.
#   NEWS_PROFILE_DIR  profile folder holding News/CMSPublish.ini and News/StoryFiles/ (default: stubs/sample)
#   NEWS_DATA_DIR     the stand-ins' data: <database>.db, published/, ftp/, logs/ (default: /tmp/newsroom-data)
#   NEWS_SQL_PORT     port of the SQL Server stand-in (default: 11433)
set -eu
here=$(cd "$(dirname "$0")" && pwd)
profile_dir=$(cd "${NEWS_PROFILE_DIR:-$here/sample}" && pwd)
data=${NEWS_DATA_DIR:-/tmp/newsroom-data}
sql_port=${NEWS_SQL_PORT:-11433}
ini="$profile_dir/News/CMSPublish.ini"
setting() { sed -n "s/^[[:space:]]*$1[[:space:]]*=[[:space:]]*//Ip" "$ini" | tr -d '\r' | head -n 1; }
port_of() { setting "$1" | sed -E 's#^[a-z]+://[^:/]+:([0-9]+).*#\1#'; }
web_port=$(port_of WebURL)
ftp_port=$(port_of FTPImageURL)

profile=Sample
for arg in "$@"; do
  case "${arg^^}" in /PROFILE=*) profile=${arg#*=}; profile=${profile//\"/} ;; esac
done

dotnet build -v q -nologo "$here/../src/App.vbproj" >/dev/null
dotnet build -v q -nologo "$here/NewsServer/NewsServer.vbproj" >/dev/null
mkdir -p "$data/ftp/images" "$data/ftp/audio" "$data/logs"

# The registry values that frmMain_Load and the debug log read.
export MONO_REGISTRY_PATH="$data/registry"
key="$MONO_REGISTRY_PATH/LocalMachine/software/prinovik"
mkdir -p "$key/myriad v3/profiles/${profile,,}/filelocations"
echo "<values><value name=\"DebugPath\" type=\"string\">$data/logs</value></values>" > "$key/values.xml"
cat > "$key/myriad v3/profiles/${profile,,}/filelocations/values.xml" <<EOF
<values><value name="Data" type="string">$profile_dir</value><value name="SQLServerConnection" type="string">Provider=SQLOLEDB;Data Source=127.0.0.1,$sql_port;User ID=newsroom;Password=newsroom;DataTypeCompatibility=80</value></values>
EOF

pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
wait_port() { for _ in $(seq 100); do (echo > "/dev/tcp/127.0.0.1/$1") 2>/dev/null && return; sleep 0.2; done; echo "port $1 did not open" >&2; exit 1; }

dotnet "$here/NewsServer/bin/Debug/net10.0/NewsServer.dll" "$data" "$sql_port" "$web_port" "$(setting HTTPPassword)" > "$data/logs/NewsServer.log" 2>&1 &
pids+=($!)
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$ftp_port" -w -d "$data/ftp" -u "$(setting FTPUsername)" -P "$(setting FTPPassword)" > "$data/logs/ftp.log" 2>&1 &
pids+=($!)
wait_port "$sql_port"; wait_port "$web_port"; wait_port "$ftp_port"

if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1024x768x24 >/dev/null 2>&1 &
  pids+=($!)
  export DISPLAY=:97
  sleep 1
fi

cd "$here/../src/bin/Debug/net48"
MONO_IOMAP=all mono App.exe "$@"
