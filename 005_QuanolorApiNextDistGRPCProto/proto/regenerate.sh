#!/usr/bin/env bash
# Regenerates the generated pieces of 005 from QuanolorApiNextDistGRPCProto.proto with protoc and
# grpc_csharp_plugin of the NuGet package Grpc.Tools. The message classes, DisconnectReasonEnum
# and ElementGroupEnum in src/ are kept by hand, so they are cut from protoc's output: what is
# written is the reflection class with the other enums (src/QuanolorApiNextDistGRPCProto.cs) and
# the service (src/QuanolorApiNextDistGRPCProtoGrpc.cs).
set -euo pipefail
cd "$(dirname "$0")"
ver=2.67.0
tools="${NUGET_PACKAGES:-$HOME/.nuget/packages}/grpc.tools/$ver/tools/linux_x64"
tmp=$(mktemp -d)
trap 'rm -rf "$tmp"' EXIT
if [ ! -x "$tools/protoc" ]; then
  printf '<Project Sdk="Microsoft.NET.Sdk"><PropertyGroup><TargetFramework>netstandard2.0</TargetFramework></PropertyGroup><ItemGroup><PackageReference Include="Grpc.Tools" Version="%s" /></ItemGroup></Project>' "$ver" > "$tmp/t.csproj"
  dotnet restore "$tmp/t.csproj" -nologo >/dev/null
fi
"$tools/protoc" --csharp_out="$tmp" --grpc_out="$tmp" --plugin=protoc-gen-grpc="$tools/grpc_csharp_plugin" QuanolorApiNextDistGRPCProto.proto
awk '
  /^  #region Messages/ { skip = 1 }
  skip == 1 { if (/^  #endregion/) skip = 0; next }
  /^  \/\/\// { doc = doc $0 "\n"; next }
  /^  public enum (DisconnectReasonEnum|ElementGroupEnum) / { doc = ""; skip = 2; next }
  skip == 2 { if (/^  }/) skip = 3; next }
  skip == 3 && /^$/ { skip = 0; next }
  { skip = 0; printf "%s", doc; doc = ""; print }
' "$tmp/QuanolorApiNextDistGRPCProto.cs" > ../src/QuanolorApiNextDistGRPCProto.cs
cp "$tmp/QuanolorApiNextDistGRPCProtoGrpc.cs" ../src/
