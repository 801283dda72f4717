# Source this (. stubs/env.sh) before starting the program or its tests: it builds the native
# stand-ins, links the browser stand-in under each address the program names, creates the
# registry profile and sets PATH, LD_LIBRARY_PATH and MONO_IOMAP.
STUBS="$(cd "$(dirname "${BASH_SOURCE:-$0}")" && pwd)"
out="$STUBS/out"
mkdir -p "$out/links/https:" "$out/links/http:"
for lib in kernel32 shell32; do
  [ "$out/lib$lib.so" -nt "$STUBS/$lib.c" ] || gcc -shared -fPIC -o "$out/lib$lib.so" "$STUBS/$lib.c"
done
for url in www.reader-updates.example support.example inv-veri.chinatax.gov.cn/index.html \
    etax.shenzhen.chinatax.gov.cn/BsfwtWeb/apps/views/fp/fpcy/fp_fpcy.html; do
  mkdir -p "$(dirname "$out/links/https:/$url")"
  ln -sf "$STUBS/browser.sh" "$out/links/https:/$url"
done
ln -sf "$STUBS/browser.sh" "$out/links/http:/pjcy.mof.gov.cn"
sh "$STUBS/profile.sh"
export PATH="$out/links:$PATH"
export LD_LIBRARY_PATH="$out${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_IOMAP=all
export STUBS_LOG="${STUBS_LOG:-/tmp/invoice-reader-stubs.log}"
