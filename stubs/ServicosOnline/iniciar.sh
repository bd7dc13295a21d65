#!/usr/bin/env bash
# Prepares this machine for the online-services stand-in and the jobs that use outside servers:
# hosts entries for the vendor's two hosts -> 127.0.0.1, a local CA (trusted by Debian and by Mono
# through cert-sync) and the HTTPS certificate of the stand-in, the FTP server of the remote backup
# (vsftpd, user bkremoto/bkremoto, home /srv/backup-remoto) and an SMTP sink on 127.0.0.1:25 that
# keeps every message in the Maildir /var/mail/servicos-online. Safe to run again.
# With --servidor it also builds and starts the stand-in itself on ports 80/443 with dados.xml
# (the tests start their own instance, so leave it off when running them).
set -euo pipefail
aqui="$(cd "$(dirname "$0")" && pwd)"
need=()
for p in vsftpd python3-aiosmtpd openssl ca-certificates-mono; do dpkg -s "$p" >/dev/null 2>&1 || need+=("$p"); done
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

for h in www.servicos-online.example www.fornecedor.example; do
  grep -q "[[:space:]]$h\$" /etc/hosts || echo "127.0.0.1 $h" >> /etc/hosts
done

c=/etc/servicos-online
if [ ! -f $c/servidor.crt ]; then
  mkdir -p $c
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Servicos Online CA local" \
    -addext basicConstraints=critical,CA:TRUE -addext keyUsage=critical,keyCertSign,cRLSign \
    -keyout $c/ca.key -out $c/ca.crt 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=www.fornecedor.example" -keyout $c/servidor.key -out $c/servidor.csr 2>/dev/null
  printf 'subjectAltName=DNS:www.fornecedor.example,DNS:www.servicos-online.example\nextendedKeyUsage=serverAuth\n' > $c/ext.cnf
  openssl x509 -req -in $c/servidor.csr -CA $c/ca.crt -CAkey $c/ca.key -CAcreateserial -days 3650 \
    -extfile $c/ext.cnf -out $c/servidor.crt 2>/dev/null
  cp $c/ca.crt /usr/local/share/ca-certificates/servicos-online-ca.crt
  update-ca-certificates >/dev/null 2>&1
fi
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null
m="${XDG_CONFIG_HOME:-$HOME/.config}/.mono/httplistener"
mkdir -p "$m"
openssl x509 -in $c/servidor.crt -outform DER -out "$m/443.cer"
openssl rsa -in $c/servidor.key -outform PVK -pvk-none -out "$m/443.pvk" 2>/dev/null

id bkremoto >/dev/null 2>&1 || useradd -m -d /srv/backup-remoto -s /bin/sh bkremoto
echo bkremoto:bkremoto | chpasswd
install -d -o bkremoto /srv/backup-remoto/empresa1
cat > /etc/vsftpd-servicos-online.conf <<CONF
listen=YES
background=YES
anonymous_enable=NO
local_enable=YES
write_enable=YES
local_umask=022
pam_service_name=vsftpd
seccomp_sandbox=NO
isolate=NO
isolate_network=NO
pasv_min_port=40000
pasv_max_port=40100
secure_chroot_dir=/var/run/vsftpd/empty
CONF
mkdir -p /var/run/vsftpd/empty
if ! pgrep -f vsftpd-servicos-online.conf >/dev/null; then
  pkill -x vsftpd || true   # a daemon the package may have started with its own configuration
  vsftpd /etc/vsftpd-servicos-online.conf
fi

if ! pgrep -f "aiosmtpd -n -l 127.0.0.1:25" >/dev/null; then
  mkdir -p /var/mail/servicos-online/{tmp,new,cur}
  (setsid /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox /var/mail/servicos-online \
    >/var/log/smtp-servicos-online.log 2>&1 &)
  sleep 1
fi

if [ "${1:-}" = --servidor ] && ! (exec 3<>/dev/tcp/127.0.0.1/80) 2>/dev/null; then
  dotnet build "$aqui/ServicosOnline.vbproj" -o /opt/servicos-online -v q -nologo >/dev/null
  (setsid mono /opt/servicos-online/ServicosOnline.exe /opt/servicos-online/dados.xml >/var/log/servicos-online.log 2>&1 &)
  sleep 1
fi
