#!/usr/bin/env bash
# Device stand-in: starts Debian's snmpd (net-snmp) on udp:127.0.0.1:161 as the network devices that
# the jobs read, communities public (read) and private (write), SNMPv3 user snmpv3user. snmpd serves
# this machine's own standard objects; snmpd.conf adds the vendor objects, PassTable the Cisco IP SLA
# and config tables from cisco.data; the processor loads are fixed here. Installs snmpd when it is
# missing and stops the instance it started before. Usage: bash stubs/agent/start.sh
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run=$here/run
if ! command -v snmpd >/dev/null || ! command -v snmpget >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends snmpd snmp >/dev/null
    service snmpd stop >/dev/null 2>&1 || true
fi
stop() {
    if [ -f "$run/snmpd.pid" ]; then
        pid=$(cat "$run/snmpd.pid")
        kill "$pid" 2>/dev/null || true
        while kill -0 "$pid" 2>/dev/null; do sleep 0.1; done
    fi
}
stop
rm -rf "$run"
mkdir -p "$run/persist"
dotnet build "$here/PassTable/PassTable.vbproj" -o "$run/PassTable" -nologo -v q >/dev/null
{
    cat "$here/snmpd.conf"
    for table in 42 43; do
        echo "pass_persist .1.3.6.1.4.1.9.9.$table $(command -v dotnet) $run/PassTable/PassTable.dll $here/cisco.data .1.3.6.1.4.1.9.9.$table"
    done
    # ccCopyTable rows 1-254, where CiscoSaveRunningConfig writes; state 3 is successful.
    for row in $(seq 1 254); do
        for column in 3 4 14; do echo "override -rw .1.3.6.1.4.1.9.9.96.1.1.1.1.$column.$row integer 0"; done
        echo "override .1.3.6.1.4.1.9.9.96.1.1.1.1.10.$row integer 3"
    done
    # hrProcessorLoad: snmpd gives this machine's processors a load only from its second minute on,
    # and it changes. Each processor row (196608 + the N of a cpuN line of /proc/stat; two rows when
    # there is none) gets a fixed load instead.
    cpus=$(sed -n 's/^cpu\([0-9]\+\) .*/\1/p' /proc/stat)
    for n in ${cpus:-0 1}; do echo "override .1.3.6.1.2.1.25.3.3.1.2.$((196608 + n)) integer $(((12 + 18 * n) % 100))"; done
} > "$run/snmpd.conf"
export MIBS=
start() {
    SNMP_PERSISTENT_DIR=$run/persist snmpd -C -c "$run/snmpd.conf" -p "$run/snmpd.pid" -Lf "$run/snmpd.log"
    for _ in $(seq 100); do
        snmpget -v2c -c public -t 1 -r 0 127.0.0.1 .1.3.6.1.4.1.9.9.43.1.1.1.0 2>/dev/null | grep -q Timeticks && return 0
        sleep 0.2
    done
    echo "snmpd did not answer; see $run/snmpd.log" >&2
    return 1
}
start
echo "snmpd answers on udp:127.0.0.1:161"
