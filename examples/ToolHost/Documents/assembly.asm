<?xml version="1.0" encoding="utf-8"?>
<!-- Two parts and a sub-assembly. -->
<Document Type="Assembly">
  <Occurrence Name="Block:1" File="block.par"/>
  <Occurrence Name="Plate:1" File="plate.par"/>
  <Occurrence Name="Sub:1" File="subassembly.asm"/>
</Document>
