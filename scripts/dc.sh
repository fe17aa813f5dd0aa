#!/usr/bin/env bash
# Test domain controller for the Active Directory parts: provisions a Samba AD DC on this
# machine, fills it with a small directory and starts or stops it.
#
#   scripts/dc.sh start   provision (first time), seed (first time), start, wait for LDAP
#   scripts/dc.sh stop    stop the DC started by "start" (by the pid it wrote)
#
# Needs root and the Debian packages samba and samba-ad-dc.
# Settings (environment, with defaults):
#   DC_REALM           DNS name of the test domain       (CORP.TEST)
#   DC_DOMAIN          NetBIOS name of the test domain   (CORP)
#   DC_HOST            address the DC listens on         (127.0.0.1)
#   DC_HOSTNAME        host name of the DC               (dc1)
#   DC_ADMIN_USER      administrator account name        (Administrator)
#   DC_ADMIN_PASSWORD  administrator password            (Adm1n!Passw0rd)
#   DC_DIR             where the DC keeps its files      ($TMPDIR/security-dc)
#   DC_SETTINGS        settings file written for tests   ($DC_DIR/dc.settings;
#                      it also records DC_DOMAIN_SID, the SID the new domain got)
# "start" also maps the domain and DC names to DC_HOST in /etc/hosts (between marker lines,
# removed by "stop"), as a domain member's DNS would.
set -euo pipefail

DC_REALM="${DC_REALM:-CORP.TEST}"
DC_DOMAIN="${DC_DOMAIN:-CORP}"
DC_HOST="${DC_HOST:-127.0.0.1}"
DC_HOSTNAME="${DC_HOSTNAME:-dc1}"
DC_ADMIN_USER="${DC_ADMIN_USER:-Administrator}"
DC_ADMIN_PASSWORD="${DC_ADMIN_PASSWORD:-Adm1n!Passw0rd}"
DC_DIR="${DC_DIR:-${TMPDIR:-/tmp}/security-dc}"
DC_SETTINGS="${DC_SETTINGS:-$DC_DIR/dc.settings}"

REALM_LC="$(echo "$DC_REALM" | tr '[:upper:]' '[:lower:]')"
HOST_LC="$(echo "$DC_HOSTNAME" | tr '[:upper:]' '[:lower:]')"
CONF="$DC_DIR/etc/smb.conf"
PIDFILE="$DC_DIR/dc.pid"
HOSTS_MARK="# security-dc $DC_DIR"

provision() {
    mkdir -p "$DC_DIR"
    samba-tool domain provision --targetdir="$DC_DIR" --realm="$DC_REALM" --domain="$DC_DOMAIN" \
        --server-role=dc --dns-backend=NONE --adminpass="$DC_ADMIN_PASSWORD" --host-name="$DC_HOSTNAME" \
        --option="interfaces = $DC_HOST" --option="bind interfaces only = yes" \
        --option="log file = $DC_DIR/log.%m" > "$DC_DIR/provision.log" 2>&1
    # simple binds over plain LDAP, as the directory calls make them
    sed -i '/^\[global\]/a \\tldap server require strong auth = no' "$CONF"
}

# The seeded directory: OUs, users with the attributes the reports read, groups with members,
# computers with several operating systems, a contact, a delegation on OU=Sales. GPOs and sites
# come with the domain.
seed() {
    /usr/bin/python3 - "$CONF" "$REALM_LC" <<'PY'
import struct
import sys
import ldb
from samba.samdb import SamDB
from samba.auth import system_session
from samba.param import LoadParm
from samba.sd_utils import SDUtils
from samba.ndr import ndr_unpack
from samba.dcerpc import security
from samba.dsdb import (UF_NORMAL_ACCOUNT, UF_ACCOUNTDISABLE, UF_DONT_EXPIRE_PASSWD,
                        UF_WORKSTATION_TRUST_ACCOUNT, GTYPE_SECURITY_GLOBAL_GROUP,
                        GTYPE_SECURITY_UNIVERSAL_GROUP, GTYPE_SECURITY_DOMAIN_LOCAL_GROUP)

lp = LoadParm()
lp.load(sys.argv[1])
realm = sys.argv[2]
db = SamDB(url=lp.private_path("sam.ldb"), session_info=system_session(), lp=lp)
base = str(db.domain_dn())

def add(dn, **attrs):
    msg = {"dn": dn}
    msg.update(attrs)
    db.add(msg)

for ou in ["OU=Sales", "OU=East,OU=Sales", "OU=Engineering", "OU=Workstations"]:
    add(ou + "," + base, objectClass="organizationalUnit", description=ou.split(",")[0][3:] + " department")

users = [
    # sAMAccountName, given, sn, initials, container, title, department, phone, disabled, lastLogon
    ("jdoe", "John", "Doe", "JD", "OU=East,OU=Sales", "Sales Manager", "Sales", "+1 555 0101", False, "133500000000000000"),
    ("asmith", "Alice", "Smith", "AS", "OU=Engineering", "Engineer", "Engineering", "+1 555 0102", False, "133400000000000000"),
    ("bwhite", "Bob", "White", "BW", "OU=Sales", "Sales Clerk", "Sales", "+1 555 0103", True, None),
]
for sam, given, sn, initials, where, title, dept, phone, disabled, last in users:
    cn = given + " " + sn
    dn = "CN=%s,%s,%s" % (cn, where, base)
    uac = UF_NORMAL_ACCOUNT | UF_DONT_EXPIRE_PASSWD | (UF_ACCOUNTDISABLE if disabled else 0)
    add(dn, objectClass="user", sAMAccountName=sam, userPrincipalName=sam + "@" + realm,
        givenName=given, sn=sn, initials=initials, displayName=cn, title=title, department=dept,
        company="Corp Test", telephoneNumber=phone, mail=sam + "@" + realm,
        physicalDeliveryOfficeName="Building 1", description=title + " account")
    db.setpassword("(sAMAccountName=%s)" % ldb.binary_encode(sam), "P@ss-" + sam + "-1234", False)
    mods = {"userAccountControl": str(uac)}
    if last:
        mods["lastLogon"] = last
    m = ldb.Message.from_dict(db, dict(dn=dn, **mods), ldb.FLAG_MOD_REPLACE)
    db.modify(m)

# Terminal Services settings of jdoe, in userParameters as Terminal Services writes it (MS-TSTS
# 2.3.1): 96 reserved bytes, "P", the count, then the lengths, name (UTF-16LE) and value (its
# bytes as hex digits) of each property; the directory holds those bytes read as UTF-16LE text.
# Samba takes userParameters only from a local modify, not over LDAP.
def ts_parameters(props):
    blob = " ".encode("utf-16-le") * 48 + "P".encode("utf-16-le") + struct.pack("<H", len(props))
    for name, value in props:
        raw = struct.pack("<I", value) if isinstance(value, int) else value.encode("ascii") + b"\0"
        name, raw = name.encode("utf-16-le"), raw.hex().encode("ascii")
        blob += struct.pack("<HHH", len(name), len(raw), 1) + name + raw
    return blob.decode("utf-16-le").encode("utf-8")

m = ldb.Message(ldb.Dn(db, "CN=John Doe,OU=East,OU=Sales," + base))
m["userParameters"] = ldb.MessageElement(ts_parameters([
    # flags: reconnect from the same client, end a broken session, client drives, default printer
    ("CtxCfgPresent", 0xB00B1E55), ("CtxCfgFlags1", 0x0006A000), ("CtxShadow", 2),
    # times in milliseconds: 60, 480 and 30 minutes
    ("CtxMaxDisconnectionTime", 3600000), ("CtxMaxConnectionTime", 28800000), ("CtxMaxIdleTime", 1800000),
    ("CtxWFProfilePath", r"\\srv01\profiles\jdoe"), ("CtxWFHomeDir", r"\\srv01\home\jdoe"), ("CtxWFHomeDirDrive", "H:"),
    ("CtxInitialProgram", r"C:\Apps\crm.exe"), ("CtxWorkDirectory", r"C:\Apps")]), ldb.FLAG_MOD_REPLACE, "userParameters")
db.modify(m)

groups = [
    ("Sales Team", "OU=Sales", GTYPE_SECURITY_GLOBAL_GROUP, ["CN=John Doe,OU=East,OU=Sales", "CN=Bob White,OU=Sales"]),
    ("Engineers", "OU=Engineering", GTYPE_SECURITY_UNIVERSAL_GROUP, ["CN=Alice Smith,OU=Engineering"]),
    ("Project Leads", "OU=Engineering", GTYPE_SECURITY_DOMAIN_LOCAL_GROUP, ["CN=Engineers,OU=Engineering", "CN=John Doe,OU=East,OU=Sales"]),
]
for name, where, gtype, members in groups:
    add("CN=%s,%s,%s" % (name, where, base), objectClass="group", sAMAccountName=name.replace(" ", ""),
        groupType=str(gtype), description=name + " group",
        member=["%s,%s" % (m, base) for m in members])

computers = [
    ("WS01", "OU=Workstations", "Windows 10 Enterprise", "10.0 (19045)"),
    ("WS02", "OU=Workstations", "Windows 11 Pro", "10.0 (22631)"),
    ("SRV01", "CN=Computers", "Windows Server 2019 Standard", "10.0 (17763)"),
    ("SRV02", "CN=Computers", "Windows Server 2019 Standard", "10.0 (17763)"),
]
for name, where, os_name, os_ver in computers:
    add("CN=%s,%s,%s" % (name, where, base), objectClass="computer", sAMAccountName=name + "$",
        userAccountControl=str(UF_WORKSTATION_TRUST_ACCOUNT), dNSHostName=name.lower() + "." + realm,
        operatingSystem=os_name, operatingSystemVersion=os_ver, description=os_name + " machine")

# password policy: passwords expire after 41 days 14 hours 30 minutes 15 seconds
m = ldb.Message.from_dict(db, {"dn": base, "maxPwdAge": str(-((41 * 86400 + 14 * 3600 + 30 * 60 + 15) * 10000000))},
                          ldb.FLAG_MOD_REPLACE)
db.modify(m)

add("CN=Carol Vendor,OU=Sales," + base, objectClass="contact", givenName="Carol", sn="Vendor",
    displayName="Carol Vendor", mail="carol@vendor.example", company="Vendor Ltd")

# delegation on OU=Sales, as the Delegation of Control wizard grants "Reset user passwords and
# force password change at next logon" to "Sales Team": the reset-password right and pwdLastSet
# read/write, inherited to user objects
sid = str(ndr_unpack(security.dom_sid, db.search(base=base, expression="(sAMAccountName=SalesTeam)", attrs=["objectSid"])[0]["objectSid"][0]))
SDUtils(db).dacl_add_ace("OU=Sales," + base, "(OA;CIIO;CR;00299570-246d-11d0-a768-00aa006e0529;bf967aba-0de6-11d0-a285-00aa003049e2;%s)"
                         "(OA;CIIO;RPWP;bf967a0a-0de6-11d0-a285-00aa003049e2;bf967aba-0de6-11d0-a285-00aa003049e2;%s)" % (sid, sid))
PY
}

hosts_add() {
    hosts_remove
    printf '%s\n%s %s %s.%s %s\n%s end\n' "$HOSTS_MARK" "$DC_HOST" "$REALM_LC" "$HOST_LC" "$REALM_LC" "$HOST_LC" "$HOSTS_MARK" >> /etc/hosts
}

hosts_remove() {
    # /etc/hosts may be a bind mount: rewrite it in place
    local kept
    kept="$(awk -v m="$HOSTS_MARK" '$0==m{skip=1;next} $0==m" end"{skip=0;next} !skip' /etc/hosts)"
    printf '%s\n' "$kept" > /etc/hosts
}

write_settings() {
    cat > "$DC_SETTINGS" <<EOF
DC_REALM=$DC_REALM
DC_DOMAIN=$DC_DOMAIN
DC_HOST=$DC_HOST
DC_HOSTNAME=$DC_HOSTNAME
DC_ADMIN_USER=$DC_ADMIN_USER
DC_ADMIN_PASSWORD=$DC_ADMIN_PASSWORD
DC_DOMAIN_SID=$(sed -n 's/.*DOMAIN SID: *//p' "$DC_DIR/provision.log" | tail -1)
EOF
}

running() {
    [ -f "$PIDFILE" ] && kill -0 "$(cat "$PIDFILE")" 2>/dev/null
}

start() {
    if running; then
        echo "DC already running (pid $(cat "$PIDFILE"))"
        write_settings
        return 0
    fi
    if [ ! -f "$DC_DIR/.provisioned" ]; then
        # a provision that did not finish is started again
        rm -rf "$DC_DIR/etc" "$DC_DIR/private" "$DC_DIR/state" "$DC_DIR/bind-dns" "$DC_DIR/cache"
        provision
        seed
        touch "$DC_DIR/.provisioned"
    fi
    hosts_add
    write_settings
    samba -F -s "$CONF" > "$DC_DIR/samba.out" 2>&1 &
    echo $! > "$PIDFILE"
    for _ in $(seq 1 60); do
        if (exec 3<>"/dev/tcp/$DC_HOST/389") 2>/dev/null; then
            echo "DC $HOST_LC.$REALM_LC ($DC_DOMAIN) listening on $DC_HOST:389, pid $(cat "$PIDFILE"), settings $DC_SETTINGS"
            return 0
        fi
        if ! running; then break; fi
        sleep 1
    done
    echo "DC did not start; see $DC_DIR/samba.out and $DC_DIR/log.*" >&2
    return 1
}

stop() {
    if running; then
        local pid
        pid="$(cat "$PIDFILE")"
        kill "$pid"
        for _ in $(seq 1 20); do
            kill -0 "$pid" 2>/dev/null || break
            sleep 0.5
        done
        echo "DC stopped (pid $pid)"
    else
        echo "DC not running"
    fi
    rm -f "$PIDFILE"
    hosts_remove
}

case "${1:-}" in
    start) start ;;
    stop) stop ;;
    *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
