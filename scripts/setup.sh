#!/usr/bin/env bash
# Installs from Debian's packages what the suite needs, starts what it runs against (an X display
# :99, the RabbitMQ broker, cupsd with the cups-pdf printers PDF1 and PDF2) and builds every
# program into bin/.
set -e
cd "$(dirname "$0")/.."
sudo=$([ "$(id -u)" = 0 ] || echo sudo)
pkgs="mono-complete xvfb trayer fonts-wqy-microhei rabbitmq-server cups printer-driver-cups-pdf poppler-utils"
missing=$(for p in $pkgs; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
  $sudo apt-get update -qq
  $sudo env DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends $missing >/dev/null
fi
pgrep -x Xvfb >/dev/null || (Xvfb :99 >/dev/null 2>&1 &)
$sudo rabbitmqctl -q status >/dev/null 2>&1 || $sudo rabbitmq-server -detached
# The node registers with epmd some seconds after -detached returns; until then await_startup fails.
for i in $(seq 60); do $sudo rabbitmqctl -q await_startup >/dev/null 2>&1 && break; sleep 1; done
$sudo rabbitmqctl -q await_startup
pgrep -x cupsd >/dev/null || $sudo cupsd
until lpstat -r >/dev/null 2>&1; do sleep 0.5; done
for p in PDF1 PDF2; do lpstat -p $p >/dev/null 2>&1 || $sudo lpadmin -p $p -v cups-pdf:/ -E -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null; done
dotnet build SearchingSmartPrint.slnx -v q -nologo
