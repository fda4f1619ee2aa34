#!/usr/bin/env bash
# Stand-in for the SFTP server of 016 gettiExport (and the SharpSsh plug-ins): Debian's
# openssh-server run in the foreground on a 127.0.0.1 port, with its own host key, and a local
# user whose home folder keeps the uploaded files.
#   bash sftp.sh PORT WORKDIR USER PASSWORD
set -e
port=$1 dir=$2 user=$3 pass=$4
mkdir -p "$dir" /run/sshd
id "$user" >/dev/null 2>&1 || useradd -m -s /bin/sh "$user"
echo "$user:$pass" | chpasswd
[ -f "$dir/host_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$dir/host_key"
exec /usr/sbin/sshd -D -e -f /dev/null -h "$dir/host_key" -p "$port" -o ListenAddress=127.0.0.1 \
  -o PasswordAuthentication=yes -o KbdInteractiveAuthentication=no -o UsePAM=no -o PidFile=none \
  -o "Subsystem=sftp internal-sftp" -o StrictModes=no
