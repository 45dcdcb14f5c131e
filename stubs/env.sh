# Puts the stand-ins for the Windows host in reach of mini, building libsetupapi.so when needed:
# sourced by start.sh and check.sh.
stubs=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
[ "$stubs/libsetupapi.so" -nt "$stubs/setupapi.c" ] ||
    gcc -shared -fPIC -Wall -o "$stubs/libsetupapi.so" "$stubs/setupapi.c"
export PATH="$stubs:$PATH" ComSpec="$stubs/cmd.exe" LD_LIBRARY_PATH="$stubs${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
