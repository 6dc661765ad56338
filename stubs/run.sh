#!/usr/bin/env bash
# Runs the project on this machine with its stand-ins: Xvfb where there is no display, the update
# server (stubs/ftpserver.py, serving .run/ftp) and the mail server (Debian's aiosmtpd, mailbox
# .run/mail), both on 127.0.0.1, with www.updates.example and mail.your-server.de pointed there.
#   stubs/run.sh test   starts them, builds, runs the tests and ends what it started
#   stubs/run.sh start  starts them, builds and starts the launcher from its install folder
#   stubs/run.sh stop   ends what start left running
set -eu
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
run=$PWD/.run
bin=$PWD/Launcher/src/bin/Debug/net48
export FTP_ROOT=$run/ftp MAIL_DIR=$run/mail INSTALL_DIR=$bin

up() {
    mkdir -p "$FTP_ROOT/ConfigTool/Update"
    grep -q www.updates.example /etc/hosts || echo "127.0.0.1 www.updates.example mail.your-server.de" >> /etc/hosts
    if [ ! -f "$run/pids" ]; then
        # -noreset: when its last client leaves, Xvfb resets and drops the launcher that restarts itself
        [ -n "${DISPLAY:-}" ] || { Xvfb :99 -nolisten tcp -noreset >/dev/null 2>&1 & echo $! >> "$run/pids"; }
        /usr/bin/python3 stubs/ftpserver.py "$FTP_ROOT" >"$run/ftp.log" 2>&1 & echo $! >> "$run/pids"
        /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$MAIL_DIR" & echo $! >> "$run/pids"
        sleep 1
    fi
    export DISPLAY=${DISPLAY:-:99}
}
down() {
    [ ! -f "$run/pids" ] || kill $(cat "$run/pids") 2>/dev/null || true
    rm -f "$run/pids"
}
build() {
    dotnet build -v q -nologo
    [ "$bin/ConfigTool.exe" -nt stubs/ConfigTool.c ] || gcc -o "$bin/ConfigTool.exe" stubs/ConfigTool.c
}
case "${1:-}" in
    test) up; trap down EXIT; build; dotnet test --no-build ;;
    start) up; build; cd "$bin" && mono Launcher.exe ;;
    stop) down; pkill -x ConfigTool.exe || true ;;
    *) sed -n 5,7p "$0"; exit 2 ;;
esac
