#!/usr/bin/env bash
# Runs examples/kabucomRTD against the stand-in server stubs/KabuApiServer on loopback: starts the
# server, hands it a stock and an index master entry and quotes (a new one each second), then plays
# Excel with the topics given (or a default set) and stops the server.
set -euo pipefail
cd "$(dirname "$0")/../.."
dotnet build examples/kabucomRTD -c Release -nologo -v q >/dev/null
dotnet build stubs/KabuApiServer -c Release -nologo -v q >/dev/null
work=$(mktemp -d)
rest=18280; grpc=18281; base=http://127.0.0.1:$rest
dotnet stubs/KabuApiServer/bin/Release/net10.0/KabuApiServer.dll --rest-port $rest --grpc-port $grpc \
  --api-key YOUR_API_KEY --cert "$work/cert.pem" --key "$work/key.pem" > "$work/server.log" 2>&1 &
server=$!
trap 'kill $server; rm -rf "$work"' EXIT
until curl -s -o /dev/null "$base/"; do sleep 0.2; done
post() { curl -s -XPOST "$base$1" -d "$2" >/dev/null; }
post /stub/symbols/stock '[{"symbol":"7203","exchange":"T","symbolName":"トヨタ自動車","primaryExchange":"T","tradeUnit":100,"limitUp":3500,"limitDown":2500}]'
post /stub/symbols/index '[{"symbol":"101","symbolName":"日経平均"}]'
post /stub/quotes '[{"symbolType":"Stock","symbol":"7203","exchange":"T","element":"Price","value":"3000"},{"symbolType":"Stock","symbol":"7203","exchange":"T","element":"Ask1","value":"3001"}]'
( for i in 1 2 3 4 5 6; do sleep 1
    post /stub/quotes "[{\"symbolType\":\"Stock\",\"symbol\":\"7203\",\"exchange\":\"T\",\"element\":\"Price\",\"value\":\"$((3000 + i))\"},{\"symbolType\":\"Index\",\"symbol\":\"101\",\"exchange\":\"Indices\",\"element\":\"Price\",\"value\":\"3800$i\"}]"
  done ) &
export KABUCOM_RESTAPI_URL=$base/v1/ KABUCOM_AUTH_URL=$base KABUCOM_PUSH_HOST=127.0.0.1 KABUCOM_PUSHORDER_HOST=127.0.0.1 \
  KABUCOM_PUSH_PORT=$grpc KABUCOM_CACERT=$work/cert.pem MONO_IOMAP=all
[ $# -gt 0 ] || set -- --seconds 8 ver symbolname,7203,T tradeunit,7203,T primarket,7203 price,7203,T ask1,7203,T \
  idx,price,101 idx,symbolname,101 rtdcellcnt serverstatus callrestapicnt pushrecvcnt state_pq state_pi smupdate
mono examples/kabucomRTD/bin/Release/net48/kabucomRTD.Example.exe "$@"
