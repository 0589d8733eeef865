# Ends the stand-ins that stubs/start.sh started.
for f in "$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"/.run/*.pid; do
  [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null; rm -f "$f"
done
