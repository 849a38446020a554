#!/usr/bin/env bash
# Rewrites the shipped dictionary files from src/: bash tools/MakeDic/make.sh
set -e
cd "$(dirname "$0")"
dotnet build MakeDic.vbproj -v q -nologo >/dev/null
d=../../003_Peldatia/data/dic
mk() { mono bin/MakeDic.exe "src/$1" "$2"; }
mk combined.txt $d/combined.bin
mk phrase.txt $d/phrase.bin
mk examples.txt $d/examples.eudb
mk intelli.txt $d/IntelliInput.bin
mk proverbes.txt ../../tests/data/proverbes.quavefen
mk online.txt $d/online.eudb
mk treedata.txt $d/TreeData.bin
mk treedatahz.txt $d/TreeDataHZ.bin
