// Device stand-in: zwave-js's in-process mock controller with four mock nodes, served by a Z-Wave JS server on 127.0.0.1.
// Usage: node mock.js [port] [--stdin]   (default 3000). Prints "READY <port>" once the server listens;
// with --stdin it stops when its standard input closes (the tests' way to never leave it running).
// Lines on stdin make a mock node send a report, as a real device would:
//   sensor <nodeId> <value>      multilevel sensor report (air temperature, Celsius)
//   pending <nodeId>             a binary switch node waits to join at the next inclusion
"use strict";
const os = require("node:os");
const path = require("node:path");
const readline = require("node:readline");
const { createAndStartDriverWithMockPort, createDefaultMockControllerBehaviors, createDefaultMockNodeBehaviors } = require("zwave-js/Testing");
const { MockController, MockNode, createMockZWaveRequestFrame } = require("@zwave-js/testing");
const { CommandClasses } = require("@zwave-js/core");
const cc = require("@zwave-js/cc");
const { MultilevelSensorCCReport } = cc;
const { ZwavejsServer } = require("@zwave-js/server");

const port = Number(process.argv[2] || process.env.ZWAVE_MOCK_PORT || 3000);
const HOME_ID = 0xC0FFEE01;

const config = {
    "#": 1, valueSize: 1, name: "LED mode", minValue: 0, maxValue: 2, defaultValue: 0, format: 0,
};

// id, device classes, CCs: binary switch, multilevel switch, multilevel sensor with an indicator, door lock
const nodes = [
    { id: 2, generic: 0x10, specific: 0x01, ccs: [
        { ccId: CommandClasses["Binary Switch"], version: 2 },
        { ccId: CommandClasses.Configuration, version: 4, parameters: [config] },
        { ccId: CommandClasses.Association, version: 2 },
    ] },
    { id: 3, generic: 0x11, specific: 0x01, ccs: [
        { ccId: CommandClasses["Multilevel Switch"], version: 4, primarySwitchType: 0x02 },
    ] },
    { id: 4, generic: 0x21, specific: 0x01, ccs: [
        { ccId: CommandClasses["Multilevel Sensor"], version: 11, sensors: { 1: { supportedScales: [0] } },
          getValue: () => sensorValues[4] ?? 21.5 },
        { ccId: CommandClasses.Indicator, version: 1, getValue: () => indicatorValues[4] ?? 0 },
    ] },
    { id: 5, generic: 0x40, specific: 0x03, ccs: [
        { ccId: CommandClasses["Door Lock"], version: 4, supportedOperationTypes: [1], supportedDoorLockModes: [0, 0xff] },
        { ccId: CommandClasses["User Code"], version: 1, numUsers: 3 },
    ] },
];
const sensorValues = {};
const indicatorValues = {};

// Indicator CC (zwave-js's mock only answers Get): a Set is kept and reported by the next Get.
const indicatorBehavior = {
    handleCC(controller, self, received) {
        if (received instanceof cc.IndicatorCCSet) {
            indicatorValues[self.id] = received.indicator0Value;
            return { action: "ok" };
        }
    },
};

// Association CC (zwave-js has no default mock behaviour for it): two groups of up to 5 nodes.
const GROUPS = 2, MAX_NODES = 5;
const associationBehavior = {
    handleCC(controller, self, received) {
        const groups = self.state.get("associations") ?? new Map();
        self.state.set("associations", groups);
        const report = (groupId) => new cc.AssociationCCReport({
            nodeId: controller.ownNodeId, groupId, maxNodes: MAX_NODES, nodeIds: [...(groups.get(groupId) ?? [])], reportsToFollow: 0,
        });
        if (received instanceof cc.AssociationCCSupportedGroupingsGet) {
            return { action: "sendCC", cc: new cc.AssociationCCSupportedGroupingsReport({ nodeId: controller.ownNodeId, groupCount: GROUPS }) };
        }
        if (received instanceof cc.AssociationCCGet) {
            return { action: "sendCC", cc: report(received.groupId) };
        }
        if (received instanceof cc.AssociationCCSet) {
            const set = groups.get(received.groupId) ?? new Set();
            received.nodeIds.forEach((n) => set.add(n));
            groups.set(received.groupId, set);
            return { action: "ok" };
        }
        if (received instanceof cc.AssociationCCRemove) {
            for (const [g, set] of groups) {
                if (received.groupId && received.groupId !== g) continue;
                (received.nodeIds?.length ? received.nodeIds : [...set]).forEach((n) => set.delete(n));
            }
            return { action: "ok" };
        }
    },
};

async function main() {
    const cacheDir = require("node:fs").mkdtempSync(path.join(os.tmpdir(), "zwave-mock-")); // a folder of its own each start (a pid repeats in a new PID namespace)
    const { driver, continueStartup, mockPort, serial } = await createAndStartDriverWithMockPort({
        storage: { cacheDir, lockDir: cacheDir },
        logConfig: { enabled: false },
        securityKeys: {},
    });
    const controller = await MockController.create({ homeId: HOME_ID, ownNodeId: 1, mockPort, serial });
    controller.defineBehavior(...createDefaultMockControllerBehaviors());
    const mockNodes = {};
    for (const n of nodes) {
        const node = await MockNode.create({
            id: n.id,
            controller,
            capabilities: {
                genericDeviceClass: n.generic,
                specificDeviceClass: n.specific,
                manufacturerId: 0x7fff,
                productType: 1,
                productId: n.id,
                commandClasses: [
                    CommandClasses.Version,
                    CommandClasses["Manufacturer Specific"],
                    ...n.ccs,
                ],
            },
        });
        controller.addNode(node);
        node.defineBehavior(...createDefaultMockNodeBehaviors(), associationBehavior, indicatorBehavior);
        mockNodes[n.id] = node;
    }

    driver.once("driver ready", async () => {
        const server = new ZwavejsServer(driver, { port, host: "127.0.0.1", enableDNSServiceDiscovery: false });
        await server.start(true);
        console.log(`READY ${port}`);
    });
    continueStartup();
    const stop = async () => { try { await driver.destroy(); } finally { process.exit(0); } };

    const input = readline.createInterface({ input: process.stdin });
    if (process.argv.includes("--stdin")) input.on("close", () => stop());
    input.on("line", async (line) => {
        const [cmd, id, value] = line.trim().split(/\s+/);
        if (cmd === "pending") {
            controller.nodePendingInclusion = {
                id: Number(id),
                capabilities: { genericDeviceClass: 0x10, specificDeviceClass: 0x01, manufacturerId: 0x7fff, productType: 1, productId: Number(id),
                    commandClasses: [CommandClasses.Version, CommandClasses["Manufacturer Specific"], { ccId: CommandClasses["Binary Switch"], version: 2 }] },
                setup: (node) => { mockNodes[node.id] = node; },
            };
            return;
        }
        const node = mockNodes[Number(id)];
        if (!node) return;
        let cc;
        if (cmd === "sensor") {
            sensorValues[node.id] = Number(value);
            cc = new MultilevelSensorCCReport({ nodeId: node.id, type: 1, scale: 0, value: Number(value) });
        }
        if (cc) await node.sendToController(createMockZWaveRequestFrame(cc, { ackRequested: false }));
    });

    process.on("SIGTERM", stop);
    process.on("SIGINT", stop);
}

main().catch((e) => { console.error(e); process.exit(1); });
