#!/bin/bash
# Builds the C stand-ins for the Windows DLLs the VB code declares (Lib "...") into OUTDIR, under the
# file names Mono 6.8 probes on Linux with LD_LIBRARY_PATH=OUTDIR:
#   Lib "X.DLL" (upper case) -> libX.DLL.so    Lib "x.dll" -> libx.so (".dll" is stripped)
#   Lib "Advapi32" -> libAdvapi32.so           Lib "kernel32" -> libkernel32.so
# Usage: stubs/native/build.sh OUTDIR
set -e
out=${1:?usage: build.sh OUTDIR}
src=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$out"
cc() { # cc LIBNAME SOURCE
    gcc -shared -fPIC -O2 -Wall -Wno-format-truncation -fvisibility=hidden -o "$out/$1" "$src/$2" "$src/common.c" -lpthread
}
cc libadvapi32.so advapi32.c
ln -sf libadvapi32.so "$out/libAdvapi32.so"
cc libkernel32.so kernel32.c
cc libMEAISO.DLL.so meaiso.c
cc libMEAISP.DLL.so meaisp.c
cc libMEAILG.DLL.so meailg.c
cc libMEAIMB.DLL.so meaimb.c
cc libMEAIPO.DLL.so meaipo.c
cc libMEAIAM.DLL.so meaiam.c
cc libMEAISV.DLL.so meaisv.c
cc libMEAIPS.DLL.so meaips.c
cc libMEAISM.DLL.so meaism.c
cc libMEAICP.DLL.so meaicp.c
cc libMEAIDP.DLL.so meaidp.c
