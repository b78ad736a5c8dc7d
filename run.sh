#!/usr/bin/env bash
# mileRio under Mono: build everything, then start the tray program (default) or run all tests.
#   bash run.sh        installs what is missing, starts MariaDB (schema and sample on first start),
#                      the stand-ins, a display with a system tray, and the program
#   bash run.sh test   the same preparation, then every test (each reloads the sample database)
set -e
cd "$(dirname "$0")"
ROOT=$PWD
BIN=$ROOT/src/bin/Debug/net48
export PATH=$ROOT/stubs:$BIN/MEDIHOME:$PATH LD_LIBRARY_PATH=$ROOT/stubs MONO_IOMAP=all
# Mono's named mutexes do not reach other processes, so this lock keeps to one running copy.
if [ "$1" != test ] && ! flock -n /tmp/mileRio.lock true; then echo "mileRio is already running."; exit 1; fi

missing=()
command -v mono >/dev/null || missing+=(mono-complete)
command -v mysqld >/dev/null || missing+=(mariadb-server mariadb-client)
command -v Xvfb >/dev/null || missing+=(xvfb)
command -v trayer >/dev/null || missing+=(trayer)
command -v gcc >/dev/null || missing+=(gcc libc6-dev)
command -v curl >/dev/null || missing+=(curl)
command -v xdotool >/dev/null || missing+=(xdotool)
fc-list 2>/dev/null | grep -qi nanum || missing+=(fonts-nanum)
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
fi

# Build: the program, the maker's libraries, the stand-ins and the tests.
dotnet build -nologo -v q mileRio.slnx
gcc -shared -fPIC -O2 -o stubs/libkernel32.so stubs/kernel32.c
# The launcher stand-in where Server_Load finds it; Mono starts it by name from PATH.
mkdir -p "$BIN/MEDIHOME"
install -m 755 stubs/HWN.Launcher/bin/Debug/net48/HWN.Launcher.exe "$BIN/MEDIHOME/"

# MariaDB without strict mode; port 3108 as well, where the code looks for the central SMS server.
if ! mysqladmin -uroot ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe --sql-mode='' --extra-port=3108 --skip-name-resolve >/dev/null 2>&1 &)
  for _ in $(seq 60); do mysqladmin -uroot ping >/dev/null 2>&1 && break; sleep 1; done
fi
if ! mysql -uroot -e 'USE cs2002' 2>/dev/null; then
  mysql -uroot < db/schema.sql && mysql -uroot < db/sample.sql
fi

# The stand-ins for the Medihome service, the eligibility service and the SMS agent's SQL Server
# (the sample's Setup220); the sample clinic has joined the billing-notice service, and patient
# 00000001 has consented.
pkill -f 'mono .*(MedihomeService|NhisService|SmsAgentSql).exe' || true
(cd stubs/MedihomeService/bin/Debug/net48 && exec mono MedihomeService.exe 18080) >/tmp/MedihomeService.log 2>&1 &
(cd stubs/NhisService/bin/Debug/net48 && exec mono NhisService.exe 18090) >/tmp/NhisService.log 2>&1 &
(cd stubs/SmsAgentSql/bin/Debug/net48 && exec mono SmsAgentSql.exe 1433) >/tmp/SmsAgentSql.log 2>&1 &
for _ in $(seq 30); do curl -s -o /dev/null -X POST -d '{}' http://127.0.0.1:18080/join && break; sleep 1; done
curl -s -o /dev/null -X POST -d '{"YOYANGNO":"12345678","YN":"Y","RY":"N"}' http://127.0.0.1:18080/join/set
curl -s -o /dev/null -X POST -d '{"YOYANGNO":"12345678","CHART":"00000001","AGREE_YN":"Y"}' http://127.0.0.1:18080/agree/set

# A display with a system tray when none answers (a killed Xvfb leaves its socket and lock behind).
if ! xdotool getdisplaygeometry >/dev/null 2>&1; then
  export DISPLAY=:99
  if ! xdotool getdisplaygeometry >/dev/null 2>&1; then
    rm -f /tmp/.X11-unix/X99 /tmp/.X99-lock
    (Xvfb :99 -screen 0 1280x800x24 >/dev/null 2>&1 &)
    for _ in $(seq 30); do xdotool getdisplaygeometry >/dev/null 2>&1 && break; sleep 0.5; done
  fi
  pgrep -x trayer >/dev/null || (trayer --edge top --align right --widthtype pixel --width 120 >/dev/null 2>&1 &)
fi

# Every Windows has HKCU's Run key; Mono's registry starts empty.
mkdir -p ~/.mono/registry/CurrentUser/software/microsoft/windows/currentversion/run

if [ "$1" = test ]; then
  exec dotnet test -nologo --no-build tests/mileRio.Tests/mileRio.Tests.vbproj
fi
cd "$BIN"
exec flock -n /tmp/mileRio.lock mono mileRio.exe
