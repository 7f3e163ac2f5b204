#!/usr/bin/env bash
# Stand-in for the Active Directory domain: provisions and starts a real Samba domain controller
# on loopback as EXAMPLE.TEST (DC dc1.example.test), anew on each run, and prints the environment
# a run needs. Usage, as root: eval "$(bash stubs/ad-dc/start.sh)"
set -euo pipefail
dir=${AD_DC_DIR:-/tmp/ad-dc}
pass='Passw0rd!Admin'
[ -f "$dir/samba.pid" ] && kill "$(cat "$dir/samba.pid")" 2>/dev/null && sleep 2
rm -rf "$dir" && mkdir -p "$dir"
grep -q 'dc1.example.test' /etc/hosts || echo '127.0.0.1 dc1.example.test example.test' >> /etc/hosts
samba-tool domain provision --server-role=dc --dns-backend=NONE --realm=EXAMPLE.TEST --domain=EXAMPLE \
  --host-name=dc1 --adminpass="$pass" --targetdir="$dir" --option="interfaces = lo" \
  --option="bind interfaces only = yes" >"$dir/provision.log" 2>&1
sed -i '/^\[global\]/a\        ldap server require strong auth = no\n        pid directory = '"$dir"'' "$dir/etc/smb.conf"
tool() { samba-tool "$@" -s "$dir/etc/smb.conf" >>"$dir/setup.log" 2>&1; }
tool domain passwordsettings set --account-lockout-threshold=3
tool forest directory_service dsheuristics 0000002
for nc in DC=example,DC=test CN=Partitions,CN=Configuration,DC=example,DC=test CN=Schema,CN=Configuration,DC=example,DC=test; do
  tool dsacl set --objectdn="$nc" --sddl='(A;CI;RPLCLORC;;;AN)'
done
for user in alice bob carol; do tool user create "$user" 'Passw0rd!User'; done
tool user create dave 'Passw0rd!User' --given-name=Dave --surname=Jones
tool user disable carol
samba -s "$dir/etc/smb.conf"
for i in $(seq 50); do ldapsearch -x -H ldap://127.0.0.1 -s base -b '' >/dev/null 2>&1 && break; sleep 0.2; done
# carol, disabled, is locked out by three wrong passwords
for i in 1 2 3; do ldapwhoami -x -H ldap://127.0.0.1 -D carol@example.test -w wrong >/dev/null 2>&1 || true; done
echo "export USERDNSDOMAIN=EXAMPLE.TEST AD_ADMIN='Administrator@example.test' AD_PASSWORD='$pass' AD_USER_PASSWORD='Passw0rd!User'"
