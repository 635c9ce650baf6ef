#!/usr/bin/env bash
# Installs what building, testing and running need on a new Debian machine (run as root).
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
apt-get update
apt-get install -y --no-install-recommends mono-complete xvfb xauth firebird3.0-server mariadb-server socat
bash "$(dirname "$0")/start-databases.sh"
