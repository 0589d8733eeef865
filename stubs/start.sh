# Starts the stand-ins of stubs/ in the background (sourced by test.sh; also usable alone:
# `. stubs/start.sh`). Each one listens on 127.0.0.1 only; `stubs/stop.sh` ends them.
STUBS_DIR="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
mkdir -p "$STUBS_DIR/.run"

# $1 name, $2 port, $3 folder of stubs/ with its <folder>StandIn.csproj, $4... arguments after the port.
# Builds the program, then starts it unless something already listens on the port.
stub_start() {
  local nome=$1 porta=$2 pasta=$3; shift 3
  dotnet build "$STUBS_DIR/$pasta/${pasta}StandIn.csproj" -c Release -v:q -nologo >/dev/null || return 1
  if (exec 3<>"/dev/tcp/127.0.0.1/$porta") 2>/dev/null; then return 0; fi
  dotnet "$STUBS_DIR/$pasta/bin/Release/net10.0/${pasta}StandIn.dll" "$porta" "$@" >"$STUBS_DIR/.run/$nome.log" 2>&1 &
  echo $! >"$STUBS_DIR/.run/$nome.pid"
  for _ in $(seq 1 100); do
    if (exec 3<>"/dev/tcp/127.0.0.1/$porta") 2>/dev/null; then return 0; fi
    sleep 0.2
  done
  echo "stand-in $nome did not start:"; cat "$STUBS_DIR/.run/$nome.log"; return 1
}

# Ports: STUB_HTTP_PORT (default 5080); tests read the same variables.
export STUB_HTTP_PORT=${STUB_HTTP_PORT:-5080}
stub_start http "$STUB_HTTP_PORT" Http || return 1

# SQL Server stand-in on STUB_SQL_PORT (default 1433), with the schema of 007_EVTADOR/db.
export STUB_SQL_PORT=${STUB_SQL_PORT:-1433}
stub_start sql "$STUB_SQL_PORT" SqlServer "$STUBS_DIR/../007_EVTADOR/db" || return 1
# The main connection that BOUtil.InicializaBancos reads from HKLM\SOFTWARE\TRUE Information Technology\SAPH.
# Mono keeps LocalMachine in $MONO_REGISTRY_PATH/LocalMachine, a folder per key (lower case), values in values.xml.
# The stand-in takes any password; DBPassword is the password "saph" as BOSeguranca.Decodifica reads it,
# encrypted once with the project's own Cryptography (SetPassword as in Decodifica, then EncryptString("saph");
# a random salt, so another run gives another, equally good, text). Producao.sql's PARAMETROS rows use it too.
export MONO_REGISTRY_PATH="$STUBS_DIR/.run/registro"
mkdir -p "$MONO_REGISTRY_PATH/LocalMachine/software/true information technology/saph"
cat >"$MONO_REGISTRY_PATH/LocalMachine/software/true information technology/saph/values.xml" <<FIM
<values>
<value name="DBConn" type="string">User Id=Producao;Data Source=127.0.0.1,$STUB_SQL_PORT;Connect Timeout=30;</value>
<value name="DBPassword" type="string">mCoEBk1YMe4Z4Dc1TccULQ==</value>
</values>
FIM

# SMTP stand-in on STUB_SMTP_PORT (default 2525): the messages it takes are files in STUB_SMTP_DIR.
export STUB_SMTP_PORT=${STUB_SMTP_PORT:-2525} STUB_SMTP_DIR="$STUBS_DIR/.run/smtp"
stub_start smtp "$STUB_SMTP_PORT" Smtp "$STUB_SMTP_DIR" || return 1
# The Windows event log (BOUtil.EventMsg): Mono's own file-backed one, under .run/eventlog.
export MONO_EVENTLOG_TYPE="local:$STUBS_DIR/.run/eventlog"
# The code's Windows paths (a folder, "\" and a file name): Mono maps the backslashes, as test.sh does.
export MONO_IOMAP=all
