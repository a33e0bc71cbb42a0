# Prepares this machine for the stand-ins in stubs/; source it from the project's root:
#   . stubs/prepara.sh
# It builds libkernel32.so (the INI functions that ModuloUtil declares), points the FTP and
# database host names that the code names at this machine, and exports the Mono settings.
raiz=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
mkdir -p "$raiz/stubs/bin"
gcc -shared -fPIC -O2 -o "$raiz/stubs/bin/libkernel32.so" "$raiz/stubs/kernel32.c"
ln -sf libkernel32.so "$raiz/stubs/bin/libKERNEL32.so"
for host in ftp.sync-server.example dbserver.example; do
    grep -q "[[:space:]]$host\$" /etc/hosts || echo "127.0.0.1 $host" >> /etc/hosts
done
export MONO_IOMAP=all
export LD_LIBRARY_PATH="$raiz/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_EVENTLOG_TYPE="local:$raiz/eventlog"
