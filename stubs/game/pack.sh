#!/usr/bin/env bash
# Packs the stand-in game folder's catalogs: every folder catalogs/NAME (in stubs/game and in each
# extensions/ID) becomes NAME.cat + NAME.dat beside that catalogs folder. A .cat line reads
# "path size timestamp md5"; the .dat holds the files' bytes one after another in that order.
set -euo pipefail
cd "$(dirname "$0")"
for src in catalogs/*/ extensions/*/catalogs/*/; do
  [ -d "$src" ] || continue
  name=$(basename "$src"); out=$(dirname "$(dirname "$src")")
  # Written aside and moved in place, so a reader never sees a half-written pair.
  cat=$out/$name.cat.$$; dat=$out/$name.dat.$$
  : > "$cat"; : > "$dat"
  (cd "$src" && find . -type f | sed 's#^\./##' | LC_ALL=C sort) | while read -r f; do
    size=$(stat -c %s "$src$f"); md5=$(md5sum < "$src$f" | cut -d' ' -f1)
    echo "$f $size 1700000000 $md5" >> "$cat"
    cat "$src$f" >> "$dat"
  done
  mv "$dat" "$out/$name.dat"; mv "$cat" "$out/$name.cat"
done
