#!/usr/bin/env bash
# The SFTP server the NielsenIQ export (monitor job 122) uploads to in the tests: Debian's sshd on
# 127.0.0.1:46422 only (the port the job uses when it re-sends a range), with its own config and
# host key under $TMPDIR/sftp-nielseniq, password login for the local user nielseniq only, kept in
# the chroot /srv/nielseniq by internal-sftp, so the job's /DELIVERY/... paths land in
# /srv/nielseniq/DELIVERY. Safe to run again: it starts sshd only when nothing listens there.
set -euo pipefail
USUARIO=nielseniq SENHA=${NIELSENIQ_SENHA:-nielseniq-sftp} PORTA=46422
RAIZ=/srv/nielseniq DIR=${TMPDIR:-/tmp}/sftp-nielseniq

if [ ! -x /usr/sbin/sshd ]; then
  apt-get update -qq
  # the package's own ssh service must not start: only the server below runs
  politica=0
  if [ ! -e /usr/sbin/policy-rc.d ]; then printf '#!/bin/sh\nexit 101\n' > /usr/sbin/policy-rc.d; chmod +x /usr/sbin/policy-rc.d; politica=1; fi
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq openssh-server >/dev/null
  [ "$politica" = 0 ] || rm -f /usr/sbin/policy-rc.d
fi

id "$USUARIO" >/dev/null 2>&1 || useradd --system --no-create-home --home-dir / --shell /usr/sbin/nologin "$USUARIO"
echo "$USUARIO:$SENHA" | chpasswd

# the chroot and its parents belong to root and only root writes them; the tree below is the user's
mkdir -p "$RAIZ/DELIVERY/WEEKLY" "$RAIZ/DELIVERY/NOVO SETS"
chown root:root "$RAIZ"; chmod 755 "$RAIZ"
chown -R "$USUARIO:$USUARIO" "$RAIZ/DELIVERY"

mkdir -p "$DIR" /run/sshd; chmod 700 "$DIR"
[ -f "$DIR/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$DIR/ssh_host_ed25519_key"
cat > "$DIR/sshd_config" <<CONF
ListenAddress 127.0.0.1
Port $PORTA
HostKey $DIR/ssh_host_ed25519_key
PidFile $DIR/sshd.pid
PasswordAuthentication yes
KbdInteractiveAuthentication no
PubkeyAuthentication no
PermitRootLogin no
AllowUsers $USUARIO
AllowTcpForwarding no
X11Forwarding no
Subsystem sftp internal-sftp
Match User $USUARIO
  ChrootDirectory $RAIZ
  ForceCommand internal-sftp
CONF

if ! ss -ltn | grep -q "127.0.0.1:$PORTA "; then
  /usr/sbin/sshd -f "$DIR/sshd_config"
  for i in $(seq 20); do ss -ltn | grep -q "127.0.0.1:$PORTA " && break; sleep 0.5; done
fi
