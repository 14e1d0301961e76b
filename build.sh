#!/usr/bin/env bash
# Builds every project, in dependency order, then lays out the install root run/.
set -euo pipefail
cd "$(dirname "$0")"

# Libraries and programs, in dependency order (stubs <- 002 <- 001; stubs <- 004; stubs, 005 <- 003).
PROJECTS=(
  stubs/HSCF/HSCF.csproj
  stubs/PluginSdk/PluginSdk.csproj
  stubs/ManagedMqttClient/ManagedMqttClient.csproj
  stubs/Zigbee2MqttBridge/Zigbee2MqttBridge.csproj
  stubs/LegacyApi/LegacyApi.csproj
  stubs/Mail/Mail.csproj
  stubs/CSScriptLibrary/CSScriptLibrary.csproj
  stubs/NReco.VideoConverter/NReco.VideoConverter.csproj
  stubs/ASPHost/ASPHost.csproj
  stubs/HelperMobile/HelperMobile.csproj
  stubs/HelperUtil/HelperUtil.csproj
  stubs/SpeakerClient/SpeakerClient.csproj
  002_SchedulerClasses/src/SchedulerClasses.vbproj
  stubs/ZWaveJS.NET/ZWaveJS.NET.csproj
  004_HSPIZWavePlus/src/HSPI_ZWavePlus.csproj
  005_Zigbee2MqttNet/src/Zigbee2MqttNet.csproj
  005_Zigbee2MqttNet/example/Example.csproj
  003_HSPIZigbeePlus/src/HSPI_ZigbeePlus.csproj
  001_SyvoNia/src/App.vbproj
)

# Test projects: net10.0 ones run with `dotnet test`, net48 ones under mono with xunit.console.
TESTS_NET10=(
  005_Zigbee2MqttNet/tests/Zigbee2MqttNet.Tests.csproj
  003_HSPIZigbeePlus/tests/HSPI_ZigbeePlus.Tests.csproj
)
TESTS_NET48=(
  001_SyvoNia/tests/SyvoNia.Tests.vbproj
  004_HSPIZWavePlus/tests/HSPI_ZWavePlus.Tests.csproj
  002_SchedulerClasses/tests/SchedulerClasses.Tests.vbproj
)

for p in "${PROJECTS[@]}" "${TESTS_NET10[@]}" "${TESTS_NET48[@]}"; do
  echo "== build $p"
  dotnet build "$p" -c Release -nologo -v q -clp:ErrorsOnly
done

# The install root (gExePath): the server, the plugins and the default files that ship in the repo.
mkdir -p run
[ -x layout.sh ] && ./layout.sh run
exit 0
