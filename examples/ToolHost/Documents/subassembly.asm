<?xml version="1.0" encoding="utf-8"?>
<!-- A sub-assembly of a block and a plate. -->
<Document Type="Assembly">
  <Occurrence Name="Block:1" File="block.par"/>
  <Occurrence Name="Plate:1" File="plate.par"/>
</Document>
