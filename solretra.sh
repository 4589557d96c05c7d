#!/usr/bin/env bash
# Builds SolreTra and the stand-ins of stubs/, then "testar" runs the tests and "iniciar" starts
# SolreTra under Mono with the stand-ins (data files in dados/, see README.md).
set -e
cd "$(dirname "$0")"
raiz=$PWD
faltam=""
command -v mono >/dev/null || faltam="$faltam mono-complete"
command -v Xvfb >/dev/null || faltam="$faltam xvfb"
command -v socat >/dev/null || faltam="$faltam socat"
command -v openbox >/dev/null || faltam="$faltam openbox"
command -v gcc >/dev/null || faltam="$faltam gcc"
if [ -n "$faltam" ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $faltam >/dev/null
fi

projetos="src stubs/System.Management stubs/Modem stubs/Painel"
[ "$1" = testar ] && projetos="$projetos tests"
for projeto in $projetos; do
    dotnet build -nologo -v q -clp:ErrorsOnly\;NoSummary "$projeto"
done
gcc -shared -fPIC -O2 -o src/bin/Debug/net48/libkernel32.so stubs/kernel32/kernel32.c
[ "$1" = testar ] && cp src/bin/Debug/net48/libkernel32.so tests/bin/Debug/net48/
gcc -shared -fPIC -O2 -o stubs/Modem/bin/Debug/net48/linhas_modem.so stubs/Modem/linhas_modem.c -ldl

export MONO_PATH=$raiz/stubs/System.Management/bin/Debug/net48 MONO_IOMAP=all LANG=pt_BR.UTF-8
export LD_PRELOAD=$raiz/stubs/Modem/bin/Debug/net48/linhas_modem.so
trap 'kill $(jobs -p) 2>/dev/null || true' EXIT
if [ -z "$DISPLAY" ]; then
    tela=97
    while [ -e /tmp/.X11-unix/X$tela ]; do tela=$((tela + 1)); done
    Xvfb :$tela -screen 0 1024x768x24 >/dev/null 2>&1 &
    export DISPLAY=:$tela
    sleep 1
    openbox >/dev/null 2>&1 &
fi

case "$1" in
testar)
    DOTNET_CLI_UI_LANGUAGE=en dotnet test --no-build -nologo tests
    ;;
iniciar)
    dados=$raiz/dados
    mkdir -p "$dados/wmi" "$dados/painel" "$dados/portas"
    export WMI_REPOSITORY=$dados/wmi XDG_DATA_HOME=$dados/config
    : > "$WMI_REPOSITORY/Win32_POTSModem.txt"
    for n in 1 2; do
        mkdir -p "$dados/modem$n"
        socat pty,raw,echo=0,link="$dados/portas/modem$n" pty,raw,echo=0,link="$dados/portas/modem$n.b" &
        while [ ! -e "$dados/portas/modem$n.b" ]; do sleep 0.1; done
        mono stubs/Modem/bin/Debug/net48/Modem.exe "$dados/portas/modem$n.b" "$dados/modem$n" 35000000000000$n &
        printf 'AttachedTo=%s\tDescription=Modem simulado %s\n' "$dados/portas/modem$n" $n >> "$WMI_REPOSITORY/Win32_POTSModem.txt"
    done
    porta=${PAINEL_PORTA:-8090}
    mono stubs/Painel/bin/Debug/net48/Painel.exe $porta "$dados/painel" &
    exe=$raiz/src/bin/Debug/net48/SolreTra.exe
    # Mono's WinForms hangs when the form starts minimised (see README.md): normal window by default
    [ -f "${exe%/*}/SolreTra.ini" ] || printf '[SolreTra]\r\nMin=N\r\n' > "${exe%/*}/SolreTra.ini"
    config=$XDG_DATA_HOME/SolreTra/SolreTra.exe_Url_$(printf 'file://%s' "$exe" | sha1sum | cut -c1-40)
    mkdir -p "$config"
    cat > "$config/user.config" <<XML
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <userSettings>
    <SolreTra.My.MySettings>
      <setting name="RetornosServidor" serializeAs="String"><value>http://localhost:$porta/Get</value></setting>
      <setting name="ProcessamentoServidor" serializeAs="String"><value>http://localhost:$porta/Set</value></setting>
    </SolreTra.My.MySettings>
  </userSettings>
</configuration>
XML
    mono "$exe"
    ;;
esac
