#!/usr/bin/env bash
# Inicia o PedidoSiteServer com os substitutos desta máquina: o servidor SMTP (aiosmtpd do Debian,
# porta 2525), o substituto da loja (stubs/loja, porta 18085) e, na primeira vez, os bancos de
# exemplo em src/bin/Debug/net48/dados e uma cópia dos pedidos de exemplo em .../loja.
set -e
cd "$(dirname "$0")"
dotnet build src/PedidoSiteServer.vbproj -nologo -v q
dotnet build stubs/loja/loja.vbproj -nologo -v q
bin=src/bin/Debug/net48
if [ ! -f "$bin/dados/emp01.mdb" ]; then
  mkdir -p "$bin/dados"
  for banco in emp01 Ibge imposto; do sqlite3 "$bin/dados/$banco.mdb" < "src/bancos/$banco.sql" > /dev/null; done
  sqlite3 "$bin/dados/emp01.mdb" < src/bancos/exemplo.sql
fi
[ -d "$bin/loja" ] || cp -r stubs/loja/pedidos "$bin/loja"
trap 'kill $(jobs -p) 2> /dev/null' EXIT
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$PWD/$bin/emails" &
mono stubs/loja/bin/Debug/net48/loja.exe http://127.0.0.1:18085/ token-loja-local "$PWD/$bin/loja" &
cd "$bin"
LANG=pt_BR.UTF-8 MONO_IOMAP=all mono pedidositeserver-Lojcomm.exe
