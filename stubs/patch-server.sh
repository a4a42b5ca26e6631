#!/bin/sh
# Stand-in patch server: the plainest static file server, on 127.0.0.1 only. It serves a folder
# that holds server.cnx and the patch files (.7z) that server.cnx names.
# Use: stubs/patch-server.sh FOLDER PORT, with PATCHURL=http://127.0.0.1:PORT in the shard.cfg.
exec python3 -m http.server "$2" --bind 127.0.0.1 --directory "$1"
