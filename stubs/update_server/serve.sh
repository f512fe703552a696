#!/usr/bin/env bash
# Stand-in for the add-on maker's update server: serves Update.dat ("release|zip|notes") and the
# zip it names from this folder with Python's own http.server on 127.0.0.1. The port is the
# setting UPDATE_SERVER_PORT (default 8321); the SERVER line of Config.dat points at it.
cd "$(dirname "$0")" && exec python3 -m http.server "${UPDATE_SERVER_PORT:-8321}" --bind 127.0.0.1
