#!/bin/sh
# Stand-in for the vendor diagnostic tools the one-check programs start (cpu-diags, cmos-diags, mbd-diags,
# rtctimer-diags, AVerTVDiag), installed under each tool's name. It appends "<name> <arguments>" to the file named by
# IXVEVO_STUB_LOG. What it reports comes from the file named by IXVEVO_DIAG_RESULTS, lines "<name> <text>" (name
# without .exe): each text for this tool is printed (e.g. "TestFailed 2E0C01", "ReportFailure 3C1F07"), but a text
# "status=<value>" is written, as AVerTVDiag leaves its failure, as value "status" of HKCU\Software\AverMedia\Diagnostic
# in Mono's registry ($HOME/.mono/registry). A tool without lines prints "<name>: PASSED".
name=$(basename "$0" .exe)
printf "%s\n" "$(basename "$0") $*" >> "${IXVEVO_STUB_LOG:-/dev/null}"
lines=$(grep "^$name " "${IXVEVO_DIAG_RESULTS:-/dev/null}" 2>/dev/null | cut -d' ' -f2-)
[ -n "$lines" ] || { echo "$name: PASSED"; exit 0; }
printf "%s\n" "$lines" | while IFS= read -r text; do
    case "$text" in
        status=*) key="$HOME/.mono/registry/CurrentUser/software/avermedia/diagnostic"; mkdir -p "$key"
                  printf '<values>\n<value name="status"\ntype="string">%s</value>\n</values>\n' "${text#status=}" > "$key/values.xml" ;;
        *) echo "$text" ;;
    esac
done
exit 0
