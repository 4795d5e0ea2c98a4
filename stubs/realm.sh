# Windows sign-in stand-in: a throw-away Kerberos realm on this machine, so that Integrated Security
# (GSSAPI under Mono) gets a ticket for MSSQLSvc/localhost. Source it: . stubs/realm.sh
# It leaves /etc alone and exports KRB5_CONFIG, KRB5_KDC_PROFILE and KRB5CCNAME.
KRB5_DIR=$(mktemp -d)
export KRB5_CONFIG=$KRB5_DIR/krb5.conf KRB5_KDC_PROFILE=$KRB5_DIR/kdc.conf KRB5CCNAME=FILE:$KRB5_DIR/ccache
printf '[libdefaults]\n default_realm = LOCAL.TEST\n dns_canonicalize_hostname = false\n rdns = false
[realms]\n LOCAL.TEST = {\n  kdc = localhost\n }\n' > "$KRB5_CONFIG"
printf '[realms]\n LOCAL.TEST = {\n  database_name = %s/principal\n  key_stash_file = %s/stash\n }\n' \
  "$KRB5_DIR" "$KRB5_DIR" > "$KRB5_KDC_PROFILE"
kdb5_util create -s -r LOCAL.TEST -P "$(head -c 16 /dev/urandom | base64)" > /dev/null
printf 'addprinc -randkey %s\naddprinc -randkey MSSQLSvc/localhost\nktadd -k %s/user.keytab %s\n' \
  "$(id -un)" "$KRB5_DIR" "$(id -un)" | kadmin.local > /dev/null
krb5kdc -P "$KRB5_DIR/kdc.pid"
kinit -k -t "$KRB5_DIR/user.keytab" "$(id -un)"
