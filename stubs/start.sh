#!/usr/bin/env bash
# Starts the scale service as its users run it, under mono-service, with the stand-ins of this folder:
# the scale stand-in (in the protocol that chaplin.ini's Protokoll names) on a pseudo terminal at
# TILLDIR/COM<Port> through socat, and the pty helper put into the service with LD_PRELOAD.
# TILLDIR is the till's folder with chaplin.ini; it becomes PCKassaPath and the service's folder.
# Usage: stubs/start.sh TILLDIR [Setting=Value ...] [weight in kg ...]   (build first: dotnet build stubs)
# Stop:  kill $(cat TILLDIR/service.lock) $(cat TILLDIR/scale.pid)
set -e
stubs=$(cd "$(dirname "$0")" && pwd)/bin/Debug/net48
dir=$(cd "$1" && pwd)
shift
cp "$stubs/PCKassaScale.exe" "$stubs/PCKassaScale.exe.config" "$dir/"
settings=("PCKassaPath=$dir")
weights=()
for arg; do case $arg in *=*) settings+=("$arg") ;; *) weights+=("$arg") ;; esac; done
for setting in "${settings[@]}"; do
  perl -0pi -e "s|(<setting name=\"${setting%%=*}\"[^>]*>\\s*)<value[^>]*?(/>\|>[^<]*</value>)|\$1<value>${setting#*=}</value>|" "$dir/PCKassaScale.exe.config"
done
if [ -f "$dir/chaplin.ini" ]; then
  key() { sed -n "/^\[DIGIVAG\]/,/^\[/s/^$1=\([^\r]*\).*/\1/p" "$dir/chaplin.ini"; }
  com="$dir/COM$(key Port)"
  rm -f "$com"
  socat pty,raw,echo=0,link="$com" EXEC:"mono $stubs/StandIns.exe $(key Protokoll) ${weights[*]:-1.234}" >/dev/null 2>"$dir/scale.log" &
  echo $! >"$dir/scale.pid"
  for _ in $(seq 50); do [ -e "$com" ] && break; sleep 0.1; done
fi
LD_PRELOAD="$stubs/ptyhelper.so" MONO_IOMAP=all mono-service -d:"$dir" -l:"$dir/service.lock" "$dir/PCKassaScale.exe"
# until the service listens on 127.0.0.1:13000 (0100007F:32C8 in LISTEN state), 10 seconds at most
for _ in $(seq 100); do grep -q ' 0100007F:32C8 00000000:0000 0A' /proc/net/tcp && exit 0; sleep 0.1; done
echo "the service is not listening on 127.0.0.1:13000; see $dir/plugins/scaleservice/logg" >&2
exit 1
