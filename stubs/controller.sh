#!/usr/bin/env bash
# Stand-in for the design program that drives the helper; the real one can't be had here.
# Usage: stubs/controller.sh HELPER_FOLDER COMMAND_TEXT...
# Starts the helper when heartbeat.txt is not there yet, sends each command through the files,
# prints every progress record it deletes and each reply, then stops the helper.
set -u
cd "$1" || exit 1
shift
echo '<RUN>' > runstop.txt
if [ ! -f heartbeat.txt ]; then
    MONO_IOMAP=all xvfb-run -a mono WindowsApplication1.exe > /dev/null 2>&1 &
    while [ ! -f heartbeat.txt ]; do sleep 0.1; done
fi

# Prints and deletes the progress record, if one is there; a final record waits for this.
takeProgress() {
    record=""
    [ -s progress.txt ] || return 1
    record=$(cat progress.txt)
    rm -f progress.txt
    echo "progress: $record"
}

for command in "$@"; do
    rm -f replyFile.txt
    printf '%s' "$command" > commandFile.txt
    echo ready > commandready.txt
    final=""
    until [ -n "$final" ] && [ -s replyFile.txt ]; do
        # A final record counts once the helper has taken this command.
        [ -f commandready.txt ] && picked="" || picked=1
        if takeProgress && [ -n "$picked" ]; then
            case $record in *"<PROGRESS>100<"* | *"<PROGRESS>ERROR<"*) final=1 ;; esac
        fi
        sleep 0.05
    done
    echo "reply: $(cat replyFile.txt)"
done

echo '<STOP>' > runstop.txt
until grep -q terminated replyFile.txt 2> /dev/null; do
    takeProgress
    sleep 0.05
done
takeProgress
echo "reply: $(cat replyFile.txt)"
